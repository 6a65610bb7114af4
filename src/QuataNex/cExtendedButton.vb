' Builds a clickable button on top of the extended panel. The constructor hands the base panel
' fixed resource images for the at-rest, highlight, pressed and disabled looks, then sets a
' default size that matches the size enum. Clicks reported by the base panel's click event are
' raised again as the button's own click event with the same arguments, so consumers subscribe to
' eExButton_Click.
Option Strict On

Imports QuataNex.cExtendedPanel



''' <summary>Class for the Standard Extended Button. Simply based off an extended panel, with additional material and event handlers</summary>
Public Class cExtendedButton
    Inherits cExtendedPanel

#Region "Events"

    Public Event eExButton_Click(sender As Object, e As ExPanelMouseEventArgs)

#End Region

    Public Sub New(ByVal mText As String, ByVal mHighlight As Color, ByVal mShadowOpacity As Integer,
                   Optional ByRef mOwner As cControlBox = Nothing,
                   Optional ByVal TextSize As cControlBox.eTextSize = cControlBox.eTextSize.Normal,
                   Optional ByVal mTextAlignment As ContentAlignment = ContentAlignment.MiddleLeft,
                   Optional ByVal mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard)
        ' The at-rest image also serves as the highlight image, and a single pressed image is
        ' supplied as the only region pair; the panel starts with no white text box and no extra
        ' images.
        MyBase.New(My.Resources.Button_AtRest, My.Resources.Button_AtRest, New LinkedList(Of cImageRegionPair)({New cImageRegionPair(1, My.Resources.Button_Pressed)}), My.Resources.Button_Disabled, mHighlight, mShadowOpacity, mText, False, mOwner, Nothing, Nothing, Nothing, Nothing, mSize, TextSize, mTextAlignment)

        ' Standard, and any value other than x2 to x4, falls back to the plain button size.
        Select Case mSize
            Case cControlBox.eControlBoxSize.x2
                MyBase.Size = cControlBox.DefaultSize_Button_X2
            Case cControlBox.eControlBoxSize.x3
                MyBase.Size = cControlBox.DefaultSize_Button_X3
            Case cControlBox.eControlBoxSize.x4
                MyBase.Size = cControlBox.DefaultSize_Button_X4
            Case Else
                MyBase.Size = cControlBox.DefaultSize_Button
        End Select
    End Sub

    Private Sub cExtendedButton_eExtendedPanel_Click(sender As Object, e As ExPanelMouseEventArgs) Handles Me.eExtendedPanel_Click

        ' The sender is always this button, whatever object raised the panel event.
        RaiseEvent eExButton_Click(Me, e)

    End Sub

    Public Overloads Function ToString() As String
        Return "Disp :: " & lblDisplayText.Text
    End Function

End Class
