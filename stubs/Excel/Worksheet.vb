''' <summary>
''' Part of the Excel stand-in: a sheet keeps its cells, cell styles, the fonts and fills set on
''' ranges, hidden columns, names, hyperlinks, form controls and embedded charts.
''' </summary>
Public Class Worksheet
    Private Const MaxRow As Integer = 1048576
    Private ReadOnly _book As Workbook
    Private ReadOnly _cells As New SortedDictionary(Of Long, Object)
    Private ReadOnly _styles As New Dictionary(Of Long, String)
    Private ReadOnly _ranges As New Dictionary(Of String, Range)
    Private ReadOnly _hiddenColumns As New SortedSet(Of Integer)
    Private ReadOnly _charts As New List(Of ChartObject)
    Public Property Name As String
    Public Property Visible As Integer
    Public Property ProtectionPassword As String
    Public ReadOnly Property Names As New Names()
    Public ReadOnly Property Hyperlinks As New Hyperlinks()
    Public ReadOnly Property Shapes As New Shapes()

    Friend Sub New(ByVal book As Workbook, ByVal name As String, ByVal visible As Integer, ByVal chartSeries As List(Of Integer))
        _book = book
        Me.Name = name
        Me.Visible = visible
        For Each count In chartSeries
            _charts.Add(New ChartObject(count))
        Next
    End Sub

    ''' <summary>
    ''' Setting a range sets its value, as Excel's default member does.
    ''' </summary>
    Public Property Range(ByVal address As String) As Object
        Get
            Dim key As String = address.Replace("$", "").ToUpperInvariant()
            ' Font, Interior and alignment live in the Range object cached under this address, so
            ' another address over the same cells shows none of them, unlike Excel, where
            ' formatting belongs to the cells.
            If Not _ranges.ContainsKey(key) Then _ranges(key) = New Range(Me, key)
            Return _ranges(key)
        End Get
        Set(ByVal value As Object)
            Range(address).Value = value
        End Set
    End Property

    Public ReadOnly Property Columns(ByVal address As String) As Range
        Get
            Return Range(address)
        End Get
    End Property

    Public Function ChartObjects(ByVal index As Integer) As ChartObject
        Return _charts(index - 1)
    End Function

    ''' <summary>
    ''' Only records the password; values can still be set through any range, unlike Excel, where
    ''' locked cells of a protected sheet refuse changes.
    ''' </summary>
    Public Sub Protect(ByVal password As String)
        ProtectionPassword = password
    End Sub

    Public Sub Activate()
        _book.ActiveSheet = Me
    End Sub

    Public Sub [Select]()
        Activate()
    End Sub

    Private Shared Function Key(ByVal row As Integer, ByVal column As Integer) As Long
        Return CLng(row) << 16 Or column
    End Function

    Friend Function GetCell(ByVal row As Integer, ByVal column As Integer) As Object
        Dim value As Object = Nothing
        _cells.TryGetValue(Key(row, column), value)
        Return value
    End Function

    Friend Sub SetCell(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
        If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
            _cells.Remove(Key(row, column))
        Else
            _cells(Key(row, column)) = value
        End If
    End Sub

    ''' <summary>
    ''' Excel refuses a style that the workbook does not hold.
    ''' </summary>
    Friend Sub SetStyle(ByVal row As Integer, ByVal column As Integer, ByVal style As String)
        If Not _book.StyleNames.Contains(style) Then Throw New COMException("No style named '" & style & "'.", &H800A03EC)
        _styles(Key(row, column)) = style
    End Sub

    Friend Sub SetColumnHidden(ByVal column As Integer, ByVal hidden As Boolean)
        If hidden Then _hiddenColumns.Add(column) Else _hiddenColumns.Remove(column)
    End Sub

    ''' <summary>
    ''' Row and column numbers of a range's corners; a range of whole columns spans every row.
    ''' </summary>
    Friend Shared Function Corners(ByVal address As String) As Integer()
        Dim parts() As String = address.Split(":"c)
        Dim first = Cell(parts(0), 1)
        Dim last = Cell(parts(parts.Length - 1), MaxRow)
        Return {first(0), first(1), last(0), last(1)}
    End Function

    Private Shared Function Cell(ByVal reference As String, ByVal defaultRow As Integer) As Integer()
        Dim column As Integer = 0
        Dim i As Integer = 0
        While i < reference.Length AndAlso Char.IsLetter(reference(i))
            column = column * 26 + (AscW(reference(i)) - AscW("A"c) + 1)
            i += 1
        End While
        Return {If(i < reference.Length, Integer.Parse(reference.Substring(i)), defaultRow), column}
    End Function

    Friend Shared Function ColumnName(ByVal column As Integer) As String
        Dim name As String = ""
        While column > 0
            name = ChrW(AscW("A"c) + (column - 1) Mod 26) & name
            column = (column - 1) \ 26
        End While
        Return name
    End Function

    Friend Sub Write(ByVal writer As TextWriter)
        writer.WriteLine("Sheet " & Workbook.Quote(Name) & " " & If(Visible = -1, "visible", If(Visible = 2, "very hidden", "hidden")))
        If _hiddenColumns.Count > 0 Then
            writer.WriteLine("  hidden columns: " & String.Join(" ", _hiddenColumns.Select(AddressOf ColumnName)))
        End If
        For Each entry In _cells
            Dim value As Object = entry.Value
            Dim text As String = If(TypeOf value Is DateTime, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value, CultureInfo.InvariantCulture))
            writer.WriteLine("  " & ColumnName(CInt(entry.Key And &HFFFF)) & (entry.Key >> 16) & " = " & text.Replace(vbLf, "\n"))
        Next
        For Each entry In Names
            writer.WriteLine("  name " & entry.Key & " " & entry.Value)
        Next
        For Each chart In _charts
            chart.Chart.Write(writer)
        Next
    End Sub
End Class

''' <summary>
''' Part of the Excel stand-in: a rectangle of cells. Its value is the first cell's; setting it fills
''' every cell, from an array by position.
''' </summary>
Public Class Range
    Private ReadOnly _sheet As Worksheet
    Private ReadOnly _corners() As Integer
    Public ReadOnly Property Font As New Font()
    Public ReadOnly Property Interior As New Interior()
    Public Property Locked As Boolean = True
    Public Property HorizontalAlignment As Integer

    Friend Sub New(ByVal sheet As Worksheet, ByVal address As String)
        _sheet = sheet
        _corners = Worksheet.Corners(address)
    End Sub

    Public Property Value As Object
        Get
            ' Only the first cell's value is returned, unlike Excel, which returns an array for a
            ' range of several cells.
            Return _sheet.GetCell(_corners(0), _corners(1))
        End Get
        Set(ByVal newValue As Object)
            Dim values As Array = TryCast(newValue, Array)
            Dim rows As Integer = _corners(2) - _corners(0)
            Dim columns As Integer = _corners(3) - _corners(1)
            If values IsNot Nothing Then
                ' Cells beyond a smaller array are left unchanged, and a one-dimensional array
                ' fills only the first row, whereas Excel writes #N/A beyond the array and repeats
                ' a one-dimensional array in every row.
                rows = Math.Min(rows, If(values.Rank = 1, 0, values.GetLength(0) - 1))
                columns = Math.Min(columns, values.GetLength(values.Rank - 1) - 1)
            End If
            For r As Integer = 0 To rows
                For c As Integer = 0 To columns
                    Dim cellValue As Object = newValue
                    If values IsNot Nothing AndAlso values.Rank = 1 Then
                        cellValue = values.GetValue(values.GetLowerBound(0) + c)
                    ElseIf values IsNot Nothing Then
                        cellValue = values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c)
                    End If
                    _sheet.SetCell(_corners(0) + r, _corners(1) + c, cellValue)
                Next
            Next
        End Set
    End Property

    Public WriteOnly Property Style As String
        Set(ByVal name As String)
            For r As Integer = _corners(0) To _corners(2)
                For c As Integer = _corners(1) To _corners(3)
                    _sheet.SetStyle(r, c, name)
                Next
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the same range, unlike Excel, which widens it to whole columns; Hidden only reads
    ''' the columns.
    ''' </summary>
    Public ReadOnly Property EntireColumn As Range
        Get
            Return Me
        End Get
    End Property

    Public WriteOnly Property Hidden As Boolean
        Set(ByVal value As Boolean)
            For c As Integer = _corners(1) To _corners(3)
                _sheet.SetColumnHidden(c, value)
            Next
        End Set
    End Property

    Public Sub [Select]()
        _sheet.Activate()
    End Sub
End Class

Public Class Font
    Public Property Name As String
    Public Property Size As Double
    Public Property Bold As Boolean
    Public Property ColorIndex As Integer
End Class

Public Class Interior
    Public Property ColorIndex As Integer
End Class

Public Class Names
    Inherits Dictionary(Of String, String)

    Public Overloads Sub Add(ByVal Name As String, ByVal RefersTo As String)
        Me(Name) = RefersTo
    End Sub
End Class

Public Class Hyperlinks
    Inherits List(Of String)

    Public Overloads Sub Add(ByVal Anchor As Object, ByVal Address As String, Optional ByVal SubAddress As String = "")
        MyBase.Add(Address & "#" & SubAddress)
    End Sub
End Class
