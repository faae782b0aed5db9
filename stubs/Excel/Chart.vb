''' <summary>
''' Part of the Excel stand-in: an embedded chart with its series, title, axes and shapes.
''' </summary>
Public Class ChartObject
    Public ReadOnly Property Chart As Chart

    Friend Sub New(ByVal seriesCount As Integer)
        Chart = New Chart(seriesCount)
    End Sub

    ''' <summary>
    ''' Does nothing in this stub, unlike Excel, where it makes the chart the active one.
    ''' </summary>
    Public Sub Activate()
    End Sub
End Class

Public Class Chart
    Private ReadOnly _series As New List(Of Series)
    Private ReadOnly _axes As New Dictionary(Of Integer, Axis)
    Public ReadOnly Property ChartTitle As New ChartTitle()
    Public ReadOnly Property PlotArea As New PlotArea()
    Public ReadOnly Property Shapes As New Shapes()

    Friend Sub New(ByVal seriesCount As Integer)
        For i As Integer = 1 To seriesCount
            _series.Add(New Series(_series))
        Next
    End Sub

    ''' <summary>
    ''' The series at that 1-based position among those not deleted.
    ''' </summary>
    Public Function SeriesCollection(ByVal index As Integer) As Series
        Return _series(index - 1)
    End Function

    Public Function Axes(ByVal type As Integer, Optional ByVal group As Integer = 1) As Axis
        If Not _axes.ContainsKey(type * 10 + group) Then _axes(type * 10 + group) = New Axis()
        Return _axes(type * 10 + group)
    End Function

    Friend Sub Write(ByVal writer As TextWriter)
        writer.WriteLine("  Chart " & Workbook.Quote(ChartTitle.Characters.Text))
        For Each series In _series
            writer.WriteLine("    Series " & Workbook.Quote(series.Name) & " XValues " & series.XValues & " Values " & series.Values)
        Next
    End Sub
End Class

Public Class Series
    Private ReadOnly _owner As List(Of Series)
    Public Property Name As String
    Public Property XValues As String
    Public Property Values As String
    Public Property MarkerStyle As Integer
    Public ReadOnly Property Border As New Border()

    Friend Sub New(ByVal owner As List(Of Series))
        _owner = owner
    End Sub

    Public Sub Delete()
        _owner.Remove(Me)
    End Sub
End Class

Public Class Border
    Public Property ColorIndex As Integer
    Public Property Weight As Integer
End Class

Public Class ChartTitle
    Public ReadOnly Property Characters As New Characters()
    Public Property Position As Integer
    Public Property Top As Double
End Class

Public Class Characters
    Public Property Text As String
End Class

Public Class PlotArea
    Public Property Left As Double
End Class

Public Class Axis
    Public Property HasTitle As Boolean
    Public ReadOnly Property AxisTitle As New AxisTitle()
    Public Property TickLabelSpacing As Integer
    Public Property TickMarkSpacing As Integer
    Public Property MinimumScaleIsAuto As Boolean
    Public Property MaximumScaleIsAuto As Boolean
    Public Property MajorUnitIsAuto As Boolean
    Public Property MinorUnitIsAuto As Boolean
    Public Property MinimumScale As Double
    Public Property MaximumScale As Double
    Public Property CrossesAt As Double
End Class

Public Class AxisTitle
    Public ReadOnly Property Font As New Font()
    Public Property Caption As String
End Class

''' <summary>
''' Text boxes and form controls (labels, group boxes, drop-downs) on a sheet or chart.
''' </summary>
Public Class Shapes
    Inherits List(Of Shape)

    ''' <summary>
    ''' Orientation, position and size are ignored in this stub, unlike Excel, which places and
    ''' sizes the box with them.
    ''' </summary>
    Public Function AddTextBox(ByVal orientation As Integer, ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double) As Shape
        Return AddShape(-1)
    End Function

    ''' <summary>
    ''' Type stores the form control kind here, unlike Excel, whose Shape.Type gives msoFormControl
    ''' and keeps the kind in FormControlType; a text box gets -1 here.
    ''' </summary>
    Public Function AddFormControl(ByVal type As Integer, ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double) As Shape
        Return AddShape(type)
    End Function

    Private Function AddShape(ByVal type As Integer) As Shape
        Dim shape As New Shape With {.Type = type}
        Add(shape)
        Return shape
    End Function
End Class

Public Class Shape
    Public Property Type As Integer
    Public ReadOnly Property TextFrame As New TextFrame()
    Public ReadOnly Property ControlFormat As New ControlFormat()
End Class

Public Class TextFrame
    Public ReadOnly Property Characters As New Characters()
End Class

Public Class ControlFormat
    Public Property ListFillRange As String
    Public Property LinkedCell As String
    Public Property DropDownLines As Integer
End Class
