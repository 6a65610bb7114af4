''' <summary>
''' A transparent spacer docked beside a cControlBox's controls. Large fills the 16 px that
''' DefaultSize_ControlBox leaves, Small the 8 px gap of DefaultSize_ControlBox_WithLabel.
''' </summary>
Public Class cSeparatorPanel
    Inherits Panel

    Public Enum eSize
        Small = 8
        Large = 16
    End Enum
    Public Enum eType
        Right
    End Enum

    Public Sub New(ByVal mSize As eSize, ByVal mType As eType)
        Me.BackColor = Color.Transparent
        Me.Width = mSize
        Me.Dock = DockStyle.Right
    End Sub

End Class
