' Stand-in for Visual Basic PowerPacks, which can't be had here: only the ShapeContainer and
' LineShape members that MainForm.Designer.vb calls. The container draws its lines when it paints.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A shape drawn by the ShapeContainer that holds it.
''' </summary>
Public MustInherit Class Shape
    Public Property Name As String

    Friend MustOverride Sub Draw(ByVal g As Graphics)
End Class

''' <summary>
''' A line from (X1, Y1) to (X2, Y2) in the coordinates of its container.
''' </summary>
Public Class LineShape
    Inherits Shape
    Public Property X1 As Integer
    Public Property X2 As Integer
    Public Property Y1 As Integer
    Public Property Y2 As Integer

    Friend Overrides Sub Draw(ByVal g As Graphics)
        g.DrawLine(SystemPens.ControlText, X1, Y1, X2, Y2)
    End Sub
End Class

''' <summary>
''' A control that paints the shapes in its Shapes collection.
''' </summary>
Public Class ShapeContainer
    Inherits Control

    Public ReadOnly Property Shapes As New ShapeCollection

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        For Each s As Shape In Shapes
            s.Draw(e.Graphics)
        Next
    End Sub
End Class

''' <summary>
''' The shapes of one ShapeContainer.
''' </summary>
Public Class ShapeCollection
    Inherits System.Collections.ObjectModel.Collection(Of Shape)

    Public Sub AddRange(ByVal Shapes As Shape())
        For Each s As Shape In Shapes
            Add(s)
        Next
    End Sub
End Class
