''' <summary>
''' Stand-in for Microsoft Excel, found by CreateObject("Excel.Application") through its ProgId. It
''' keeps the workbook that a program builds through late binding (sheets, cells, styles by name,
''' fonts, hidden columns, charts with their series and titles, names, form controls), and SaveAs
''' writes it as plain text: each sheet with its state, hidden columns, non-empty cells and names,
''' then each of its charts' title and series. Workbooks.Add needs the template file, as Excel does. Only the
''' members the report exporter calls are here.
''' </summary>
<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    Public Property ScreenUpdating As Boolean = True
    Public Property Visible As Boolean
    Public ReadOnly Property Version As String = "14.0"
    Public ReadOnly Property LanguageSettings As New LanguageSettings()
    Public ReadOnly Property Windows As New List(Of Window)
    Public ReadOnly Property ActiveWindow As New Window()
    Public ReadOnly Property WorksheetFunction As New WorksheetFunction()
    Public ReadOnly Property Workbooks As New Workbooks()

    Public Sub Quit()
        Workbooks.Clear()
    End Sub
End Class

Public Class LanguageSettings
    ''' <summary>
    ''' English (United States) for every language setting.
    ''' </summary>
    Public ReadOnly Property LanguageID(ByVal type As Integer) As Integer
        Get
            Return 1033
        End Get
    End Property
End Class

Public Class Window
    Public Property WindowState As Integer
    Public Property SplitColumn As Integer
    Public Property SplitRow As Integer
    Public Property FreezePanes As Boolean
End Class

Public Class WorksheetFunction
    ''' <summary>
    ''' Turns a row of values into a column.
    ''' </summary>
    Public Function Transpose(ByVal values As Array) As Object
        Dim column(values.Length - 1, 0) As Object
        For i As Integer = 0 To values.Length - 1
            column(i, 0) = values.GetValue(values.GetLowerBound(0) + i)
        Next
        Return column
    End Function
End Class

Public Class Workbooks
    Inherits List(Of Workbook)

    Public Overloads Function Add(ByVal template As String) As Workbook
        If Not File.Exists(template) Then
            Throw New COMException("'" & template & "' could not be found.", &H800A03EC)
        End If
        Dim book As New Workbook(Me, New Template(template))
        MyBase.Add(book)
        Return book
    End Function
End Class

Public Class Workbook
    Private ReadOnly _books As Workbooks
    Private ReadOnly _sheets As New List(Of Worksheet)
    Friend ReadOnly StyleNames As List(Of String)
    Public ReadOnly Property BuiltInDocumentProperties As New DocumentProperties()
    Public Property ActiveSheet As Worksheet

    Friend Sub New(ByVal books As Workbooks, ByVal template As Template)
        _books = books
        StyleNames = template.StyleNames
        For i As Integer = 0 To template.SheetNames.Count - 1
            ' Sheet states: 0 visible, 1 hidden, 2 very hidden; Excel's Visible is -1, 0 and 2.
            _sheets.Add(New Worksheet(Me, template.SheetNames(i), {-1, 0, 2}(template.SheetStates(i)), template.ChartSeries(i)))
        Next
        ActiveSheet = _sheets(0)
    End Sub

    ''' <summary>
    ''' A sheet by its 1-based position or by its name.
    ''' </summary>
    Public ReadOnly Property Sheets(ByVal index As Object) As Worksheet
        Get
            If TypeOf index Is String Then Return _sheets.First(Function(s) s.Name = CStr(index))
            Return _sheets(CInt(index) - 1)
        End Get
    End Property

    Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing)
        Using writer As New StreamWriter(Filename)
            writer.WriteLine("Workbook " & Quote(BuiltInDocumentProperties.Item("Title").Value))
            For Each sheet In _sheets
                sheet.Write(writer)
            Next
        End Using
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        _books.Remove(Me)
    End Sub

    Friend Shared Function Quote(ByVal value As Object) As String
        Return """" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace(vbLf, "\n") & """"
    End Function
End Class

Public Class DocumentProperties
    Private ReadOnly _properties As New Dictionary(Of String, DocumentProperty)

    Public ReadOnly Property Item(ByVal name As String) As DocumentProperty
        Get
            If Not _properties.ContainsKey(name) Then _properties(name) = New DocumentProperty()
            Return _properties(name)
        End Get
    End Property
End Class

Public Class DocumentProperty
    Public Property Value As Object
End Class
