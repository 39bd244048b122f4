' Answers the windows that a call opens, as a user would: a timer plays the steps in order, each
' waiting until its window is the newest one open, then acting on it from the window's message loop.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Dialogs
    Friend Sub Run(ByVal [Call] As Action, ParamArray Steps() As Func(Of Boolean))
        Dim Pending As New Queue(Of Func(Of Boolean))(Steps)
        Dim Waited As Integer = 0
        Dim Clock As New Timer With {.Interval = 100}
        AddHandler Clock.Tick,
            Sub()
                If Pending.Count > 0 AndAlso Pending.Peek()() Then Pending.Dequeue() : Waited = 0 : Return
                Waited += 1
                ' Nothing came that a step expects: close whatever is open so that the call returns,
                ' from the window's own loop, as a prompt that the closing opens needs this timer.
                If Waited > 200 Then Act(Function(F) True, Sub(F) F.DialogResult = DialogResult.No)
            End Sub
        Clock.Start()
        Try
            [Call]()
        Finally
            Clock.Dispose()
        End Try
        Assert.Empty(Pending)
    End Sub

    ''' <summary>A message box whose text holds Text: presses its button Button.</summary>
    Friend Function Answer(ByVal Text As String, ByVal Button As String) As Func(Of Boolean)
        Return Function() Act(Function(F) F.GetType().Name = "MessageBoxForm" AndAlso MessageText(F).Contains(Text),
                              Sub(F) Press(F, Button))
    End Function

    ''' <summary>A form of type T: does Action on it.</summary>
    Friend Function OnForm(Of T As Form)(ByVal Action As Action(Of T)) As Func(Of Boolean)
        Return Function() Act(Function(F) TypeOf F Is T, Sub(F) Action(DirectCast(F, T)))
    End Function

    ''' <summary>A window with the caption Title: does Action on it.</summary>
    Friend Function OnWindow(ByVal Title As String, ByVal Action As Action(Of Form)) As Func(Of Boolean)
        Return Function() Act(Function(F) F.Text = Title, Action)
    End Function

    Friend Function Field(ByVal Form As Form, ByVal Name As String) As Control
        Return Form.Controls.Find(Name, True)(0)
    End Function

    Friend Sub Press(ByVal Form As Form, ByVal Name As String)
        For Each Button As Button In Form.Controls.Find(Name, True).Concat(Form.Controls.Cast(Of Control)).OfType(Of Button)()
            If Button.Name = Name Or Button.Text = Name Then Button.PerformClick() : Return
        Next
        Throw New ArgumentException("No button " & Name)
    End Sub

    Friend Function MessageText(ByVal Box As Form) As String
        Return CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
    End Function

    Private Function Newest() As Form
        Return Application.OpenForms(Application.OpenForms.Count - 1)
    End Function

    Private Function Act(ByVal Find As Func(Of Form, Boolean), ByVal Action As Action(Of Form)) As Boolean
        If Application.OpenForms.Count = 0 OrElse Not Newest().Visible OrElse Not Find(Newest()) Then Return False
        Dim Form As Form = Newest()
        Form.BeginInvoke(Sub() Action(Form))
        Return True
    End Function
End Module
