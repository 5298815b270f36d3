' Stand-in for Windows Workflow Foundation 3 (System.Workflow.ComponentModel.Design): plain
' designer and theme base classes with the members the project's designer and theme use. There
' is no workflow designer surface here; layout and paint work on a designer's own bounds.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace System.Workflow.ComponentModel.Design

    Public Enum LineAnchor
        None
        Arrow
        ArrowAnchor
        Diamond
        DiamondAnchor
        Round
        RoundAnchor
        Rectangle
        RectangleAnchor
        RoundedRectangle
        RoundedRectangleAnchor
    End Enum

    <Flags>
    Public Enum DesignerContentAlignment
        Left = 1
        Top = 2
        Right = 4
        Bottom = 8
        Center = 16
        Fill = 32
    End Enum

    ' A partial designer class may repeat the attribute, so it may stand more than once.
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public NotInheritable Class ActivityDesignerThemeAttribute
        Inherits Attribute
        Private ReadOnly m_Type As Type

        Public Sub New(designerThemeType As Type)
            m_Type = designerThemeType
        End Sub

        Public ReadOnly Property DesignerThemeType As Type
            Get
                Return m_Type
            End Get
        End Property
    End Class

    Public Class WorkflowTheme
    End Class

    Public Class AmbientTheme
        Public ReadOnly Property Margin As Size
            Get
                Return New Size(8, 8)
            End Get
        End Property
    End Class

    Public Class ActivityDesignerTheme
        ''' <summary>
        ''' The theme argument is ignored here, whereas the library's designer theme keeps it as the
        ''' workflow theme that contains it.
        ''' </summary>
        Public Sub New(theme As WorkflowTheme)
        End Sub

        Public Property ForeColor As Color = Color.Black
        Public Property BorderColor As Color = Color.Gray
        Public Property BorderStyle As DashStyle = DashStyle.Solid
        Public Property BackColorStart As Color = Color.White
        Public Property BackColorEnd As Color = Color.White

        Public ReadOnly Property ForegroundPen As Pen
            Get
                ' A new pen is made on every read here, whereas the library's theme creates its
                ' pens once and keeps them itself.
                Return New Pen(ForeColor)
            End Get
        End Property
    End Class

    Public Class CompositeDesignerTheme
        Inherits ActivityDesignerTheme

        Public Sub New(theme As WorkflowTheme)
            MyBase.New(theme)
        End Sub

        Public Property ShowDropShadow As Boolean = True
        Public Property ConnectorStartCap As LineAnchor = LineAnchor.None
        Public Property ConnectorEndCap As LineAnchor = LineAnchor.ArrowAnchor

        Public ReadOnly Property ConnectorSize As Size
            Get
                Return New Size(20, 20)
            End Get
        End Property
    End Class

    Public Class HitTestInfo
    End Class

    Public Class DesignerView
        Private ReadOnly m_Designer As ActivityDesigner

        Public Sub New(associatedDesigner As ActivityDesigner)
            m_Designer = associatedDesigner
        End Sub

        Public ReadOnly Property AssociatedDesigner As ActivityDesigner
            Get
                Return m_Designer
            End Get
        End Property
    End Class

    Public Class ActivityDesignerLayoutEventArgs
        Inherits EventArgs
        Private ReadOnly m_Graphics As Graphics
        Private ReadOnly m_Theme As ActivityDesignerTheme

        Public Sub New(graphics As Graphics, designerTheme As ActivityDesignerTheme)
            m_Graphics = graphics
            m_Theme = designerTheme
        End Sub

        Public ReadOnly Property Graphics As Graphics
            Get
                Return m_Graphics
            End Get
        End Property

        Public ReadOnly Property DesignerTheme As ActivityDesignerTheme
            Get
                Return m_Theme
            End Get
        End Property

        Public ReadOnly Property AmbientTheme As AmbientTheme
            Get
                Return New AmbientTheme()
            End Get
        End Property
    End Class

    Public Class ActivityDesignerPaintEventArgs
        Inherits ActivityDesignerLayoutEventArgs

        Public Sub New(graphics As Graphics, designerTheme As ActivityDesignerTheme)
            MyBase.New(graphics, designerTheme)
        End Sub
    End Class

    Public NotInheritable Class ActivityDesignerPaint
        Public Shared Sub DrawImage(graphics As Graphics, image As Image, destination As Rectangle, alignment As DesignerContentAlignment)
            ' The alignment argument is ignored and the image is stretched over the whole
            ' rectangle; the library places the image inside the rectangle as the alignment asks.
            graphics.DrawImage(image, destination)
        End Sub
    End Class

    ''' <summary>Designer of one activity: its bounds and theme, laid out from the theme's sizes.</summary>
    Public Class ActivityDesigner
        Implements IDisposable
        Private m_Activity As Activity
        Private m_Theme As ActivityDesignerTheme
        Public Property Bounds As Rectangle = New Rectangle(0, 0, 90, 40)

        Public ReadOnly Property Activity As Activity
            Get
                Return m_Activity
            End Get
        End Property

        ''' <summary>The theme named by the designer's ActivityDesignerThemeAttribute.</summary>
        Public ReadOnly Property DesignerTheme As ActivityDesignerTheme
            Get
                If m_Theme Is Nothing Then
                    Dim attr = Me.GetType().GetCustomAttributes(GetType(ActivityDesignerThemeAttribute), True).Cast(Of ActivityDesignerThemeAttribute)().FirstOrDefault()
                    m_Theme = If(attr Is Nothing, New ActivityDesignerTheme(New WorkflowTheme()), DirectCast(Activator.CreateInstance(attr.DesignerThemeType, New WorkflowTheme()), ActivityDesignerTheme))
                End If
                Return m_Theme
            End Get
        End Property

        Public ReadOnly Property TextRectangle As Rectangle
            Get
                Return New Rectangle(Bounds.Left + 24, Bounds.Top + 4, Math.Max(0, Bounds.Width - 28), 16)
            End Get
        End Property

        Public ReadOnly Property ImageRectangle As Rectangle
            Get
                Return New Rectangle(Bounds.Left + 4, Bounds.Top + 4, 16, 16)
            End Get
        End Property

        Public Sub InitializeDesigner(activity As Activity)
            Initialize(activity)
        End Sub

        Protected Overridable Sub Initialize(activity As Activity)
            m_Activity = activity
        End Sub

        Protected Overridable Function OnLayoutSize(e As ActivityDesignerLayoutEventArgs) As Size
            Return Bounds.Size
        End Function

        Protected Overridable Sub OnPaint(e As ActivityDesignerPaintEventArgs)
            ' Only the border is drawn here; the library's designer also paints the background,
            ' the image and the text.
            Using pen As New Pen(e.DesignerTheme.BorderColor)
                pen.DashStyle = e.DesignerTheme.BorderStyle
                e.Graphics.DrawRectangle(pen, Bounds)
            End Using
        End Sub

        Public Function LayoutSize(e As ActivityDesignerLayoutEventArgs) As Size
            Bounds = New Rectangle(Bounds.Location, OnLayoutSize(e))
            Return Bounds.Size
        End Function

        Public Sub Paint(e As ActivityDesignerPaintEventArgs)
            OnPaint(e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        Protected Sub DrawConnectors(graphics As Graphics, pen As Pen, points As Point(), startCap As LineAnchor, endCap As LineAnchor)
            ' The start cap is ignored here and every end cap other than None is drawn as the same
            ' arrow; the library draws the requested anchor shape at each end.
            If endCap <> LineAnchor.None Then
                Using capped As Pen = DirectCast(pen.Clone(), Pen)
                    capped.CustomEndCap = New AdjustableArrowCap(4, 4)
                    graphics.DrawLines(capped, points)
                End Using
            Else
                graphics.DrawLines(pen, points)
            End If
        End Sub
    End Class

    Public Class CompositeActivityDesigner
        Inherits ActivityDesigner
        Private ReadOnly m_Contained As New List(Of ActivityDesigner)

        Public Property Expanded As Boolean = True

        Public ReadOnly Property ContainedDesigners As ReadOnlyCollection(Of ActivityDesigner)
            Get
                Return m_Contained.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property ActiveView As DesignerView
            Get
                Return New DesignerView(Me)
            End Get
        End Property

        ''' <summary>Gives the designer one contained designer per child of its activity.</summary>
        Protected Overrides Sub Initialize(activity As Activity)
            MyBase.Initialize(activity)
            Dim composite = TryCast(activity, CompositeActivity)
            If composite Is Nothing Then Return
            For Each child As Activity In composite.Activities
                ' Each child gets a plain ActivityDesigner here, whatever designer its activity's
                ' type names; the library creates the designer that each child's activity type
                ' names.
                Dim designer As New ActivityDesigner()
                designer.InitializeDesigner(child)
                m_Contained.Add(designer)
            Next
        End Sub

        Public Overridable Function CanInsertActivities(insertLocation As HitTestInfo, activitiesToInsert As ReadOnlyCollection(Of Activity)) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>Lays its contained designers out top to bottom, one connector between each pair.</summary>
    Public Class SequentialActivityDesigner
        Inherits CompositeActivityDesigner

        Protected Property HelpText As String = String.Empty

        Protected Overridable Function GetConnectors() As Rectangle()
            Dim theme = TryCast(DesignerTheme, CompositeDesignerTheme)
            Dim height = If(theme Is Nothing, 20, theme.ConnectorSize.Height)
            Dim connectors As New List(Of Rectangle)
            Dim top = Bounds.Top + 24
            For i = 0 To ContainedDesigners.Count
                connectors.Add(New Rectangle(Bounds.Left + Bounds.Width \ 2, top, 1, height))
                If i < ContainedDesigners.Count Then top += height + ContainedDesigners(i).Bounds.Height
            Next
            Return connectors.ToArray()
        End Function

        Public Function GetConnectorRectangles() As Rectangle()
            Return GetConnectors()
        End Function
    End Class

End Namespace
