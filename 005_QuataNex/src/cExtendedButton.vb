Option Strict On

Imports QuataNex.cExtendedPanel



''' <summary>Class for the Standard Extended Button. Simply based off an extended panel, with additional material and event handlers</summary>
Public Class cExtendedButton
    Inherits cExtendedPanel

#Region "Events"

    Public Event eExButton_Click(sender As Object, e As ExPanelMouseEventArgs)

#End Region

    ''' <summary>
    ''' Passes the panel's click on with this button as sender, so the host screen's handler
    ''' receives the button and not the panel.
    ''' </summary>
    Private Sub cExtendedButton_eExtendedPanel_Click(sender As Object, e As ExPanelMouseEventArgs) Handles Me.eExtendedPanel_Click

        RaiseEvent eExButton_Click(Me, e)

    End Sub

    Public Overloads Function ToString() As String
        Return "Disp :: " & lblDisplayText.Text
    End Function

End Class
