' Shows standard message boxes titled with the product name; each helper formats msg with
' String.Format, and the question helpers turn the button pressed into a Boolean.
Namespace trig.windows
Public Class TMsgbox
    ''' <summary>
    ''' Read once, when the class is first used.
    ''' </summary>
    Private Shared ReadOnly Title As String = Application.ProductName

    ''' <summary>
    ''' msg is a format string, so literal braces must be doubled or String.Format throws.
    ''' </summary>
    Public Shared Sub Info(ByVal msg As String, ByVal ParamArray args() As Object)
        ' NEW 3.12.1.2
        MessageBox.Show(String.Format(msg, args), Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

	Public Shared Sub Warn(ByVal msg As String, ByVal ParamArray args() As Object)
        MessageBox.Show(String.Format(msg, args), Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Public Shared Function QuestionYesNo1(ByVal msg As String, ByVal ParamArray args() As Object) As Boolean
        ' NEW 7.9.2005
        Dim r As DialogResult = MessageBox.Show(String.Format(msg, args), Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        ' True only for Yes, the default button.
        Return r = DialogResult.Yes
    End Function

	Public Shared Function WarnOkCancel2(ByVal msg As String, ByVal ParamArray args() As Object) As Boolean
        ' NEW 7.9.2005
        Dim r As DialogResult = MessageBox.Show(String.Format(msg, args), Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)

        Return r = DialogResult.OK
    End Function
End Class
End Namespace
