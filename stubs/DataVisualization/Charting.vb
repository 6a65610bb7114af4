' Stand-in for the framework's charting library (System.Windows.Forms.DataVisualization), which
' Mono does not implement. It holds only the members cExtendedGraph (BrasaTor) uses and keeps
' what the code sets on them; it draws no chart.
Imports System.Collections.ObjectModel

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
        FastLine
    End Enum

    ''' <summary>The numbers match cExtendedGraph.sOptionsGraph.eMarkerStyle.</summary>
    Public Enum MarkerStyle
        None = 0
        Square = 1
        Circle = 2
        Diamond = 3
    End Enum

    Public Enum AxisEnabled
        Auto
        [True]
        [False]
    End Enum

    Public Class Chart
        Inherits Control

        Public ReadOnly Property ChartAreas As New NamedCollection(Of ChartArea)
        Public ReadOnly Property Series As New NamedCollection(Of Series)
        Public ReadOnly Property Legends As New Collection(Of Object)
        Public ReadOnly Property Annotations As New Collection(Of Object)

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

    Public MustInherit Class ChartNamedElement
        Public Property Name As String
    End Class

    ''' <summary>A collection whose elements can also be found by their Name.</summary>
    Public Class NamedCollection(Of T As ChartNamedElement)
        Inherits Collection(Of T)

        ''' <summary>
        ''' A name that matches no element makes First throw InvalidOperationException here, where
        ''' the library throws ArgumentException. This collection also accepts a second element with
        ''' a name already in use, which the library refuses.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(Name As String) As T
            Get
                Return Me.First(Function(Element) Element.Name = Name)
            End Get
        End Property
    End Class

    Public Class ElementPosition
        Private Rectangle As RectangleF

        Public Sub FromRectangleF(Rectangle As RectangleF)
            Me.Rectangle = Rectangle
        End Sub
    End Class

    Public Class LabelStyle
        Public Property Enabled As Boolean = True
        Public Property ForeColor As Color = Color.Black
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
    End Class

    Public Class Axis
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MinorGrid As New Grid
        ''' <summary>NaN, as in the library, until the code sets a value.</summary>
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double = 0
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement

        Public Property BackColor As Color = Color.Empty
        Public Property Visible As Boolean = True
        Public ReadOnly Property Position As New ElementPosition
        Public ReadOnly Property InnerPlotPosition As New ElementPosition
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisX2 As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public ReadOnly Property AxisY2 As New Axis

        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double()
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        Public Function AddXY(XValue As Double, YValue As Double) As Integer
            Add(New DataPoint With {.XValue = XValue, .YValues = {YValue}})
            Return Count - 1
        End Function
    End Class

    Public Class Series
        Inherits ChartNamedElement

        Public Property ChartArea As String = ""
        Public Property Color As Color = Color.Empty
        ''' <summary>
        ''' Line is the default chart type in this stub, whereas the library's Series starts as
        ''' Column.
        ''' </summary>
        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        Public Property BorderWidth As Integer = 1
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
        Public Property MarkerSize As Integer = 5
        Public Property MarkerBorderWidth As Integer = 1
        Public ReadOnly Property Points As New DataPointCollection
    End Class

End Namespace
