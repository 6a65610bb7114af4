Imports System.Reflection

''' <summary>Hosts controls in a shown Form and feeds them input through their protected On* methods.</summary>
Public Module Ui

    Public Sub Raise(Target As Object, Method As String, Args As EventArgs)
        Dim Found As MethodInfo = Nothing
        Dim T As Type = Target.GetType()
        ' DeclaredOnly searches one class at a time, walking up BaseType, so protected On* methods
        ' declared on base classes such as Control are still found.
        Do While Found Is Nothing AndAlso T IsNot Nothing
            Found = T.GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly, Nothing, {Args.GetType()}, Nothing)
            ' When no overload takes the exact argument type, this falls back to any one-parameter
            ' method with that name.
            If Found Is Nothing Then Found = T.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly).FirstOrDefault(Function(m) m.Name = Method AndAlso m.GetParameters().Length = 1)
            T = T.BaseType
        Loop
        Found.Invoke(Target, {Args})
    End Sub

    Public Sub Press(Target As Control, Optional Button As MouseButtons = MouseButtons.Left, Optional X As Integer = 5, Optional Y As Integer = 5)
        ' Raises mouse-enter before the press, at (5, 5) with one click and zero wheel delta by
        ' default.
        Raise(Target, "OnMouseEnter", EventArgs.Empty)
        Raise(Target, "OnMouseDown", New MouseEventArgs(Button, 1, X, Y, 0))
    End Sub

    Public Sub Release(Target As Control, Optional Button As MouseButtons = MouseButtons.Left, Optional X As Integer = 5, Optional Y As Integer = 5)
        Raise(Target, "OnMouseUp", New MouseEventArgs(Button, 1, X, Y, 0))
    End Sub

    Public Sub Click(Target As Control, Optional Button As MouseButtons = MouseButtons.Left, Optional X As Integer = 5, Optional Y As Integer = 5)
        Press(Target, Button, X, Y)
        Release(Target, Button, X, Y)
    End Sub

    Public Function Host(ParamArray Controls() As Control) As Form
        Dim HostForm As New Form With {.Width = 700, .Height = 500}
        HostForm.Controls.AddRange(Controls)
        HostForm.Show()
        ' One DoEvents after Show lets the form and its controls process their pending messages
        ' before a test acts on them.
        Application.DoEvents()
        Return HostForm
    End Function

    ''' <summary>Pumps messages until Done is True or Milliseconds have passed.</summary>
    Public Function PumpUntil(Done As Func(Of Boolean), Optional Milliseconds As Integer = 3000) As Boolean
        Dim Watch = Stopwatch.StartNew()
        ' Done is checked before any wait, so an already-true condition returns True at once.
        ' Otherwise messages are pumped every 5 ms and False is returned once Milliseconds have
        ' passed.
        Do Until Done()
            If Watch.ElapsedMilliseconds > Milliseconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Polls for a shown window titled Title and lets Act answer it once; the caller disposes the
    ''' returned timer, which also stops a poll whose window never came.
    ''' </summary>
    Public Function AnswerWhenShown(Title As String, Act As Action(Of Form)) As Timer
        ' This timer ticks only while messages are pumped, for example inside a window's message
        ' loop or DoEvents.
        Dim Poll As New Timer With {.Interval = 20}
        AddHandler Poll.Tick, Sub()
                                  Dim Shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = Title)
                                  If Shown IsNot Nothing Then
                                      ' Stopping before Act means a second tick cannot answer the
                                      ' same window again while Act runs.
                                      Poll.Stop()
                                      Act(Shown)
                                  End If
                              End Sub
        Poll.Start()
        Return Poll
    End Function

    Public Function Find(Of T As Control)(Parent As Control) As IEnumerable(Of T)
        ' Recursive: the direct children of type T come first, then matches from each child's own
        ' subtree.
        Return Parent.Controls.OfType(Of T)().Concat(Parent.Controls.Cast(Of Control)().SelectMany(Function(c) Find(Of T)(c)))
    End Function

    ''' <summary>Clicks the cControlBox button showing Text inside a window.</summary>
    Public Function ClickOn(Text As String) As Action(Of Form)
        Return Sub(f)
                   ' Picks the control box whose DisplayText equals Text, then clicks the first
                   ' Label in its first cExtendedPanel.
                   Dim Box = Find(Of QuataNex.cControlBox)(f).First(Function(b) b.DisplayText() = Text)
                   Click(Box.Controls.OfType(Of QuataNex.cExtendedPanel)().First().Controls.OfType(Of Label)().First())
               End Sub
    End Function

    Public Function GetField(Target As Object, Name As String) As Object
        Dim T As Type = Target.GetType()
        ' Walks up base types, so private fields declared on ancestors are found too; if no class
        ' declares Name, a MissingFieldException is thrown.
        Do While T IsNot Nothing
            Dim Found = T.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If Found IsNot Nothing Then Return Found.GetValue(Target)
            T = T.BaseType
        Loop
        Throw New MissingFieldException(Name)
    End Function

End Module
