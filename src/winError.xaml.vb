Imports System.Diagnostics
Imports System.Text
Imports System.Windows

Public Class winError

  Dim m_Ex As Exception

  Public Sub New(ex As Exception)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    m_Ex = ex

  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

    Me.Close()

  End Sub

  Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

    With My.Application.Info

      txtProgram.Text = .ProductName
      txtVersion.Text = $"{.Version.Major}.{.Version.Minor}.{.Version.Build}"

    End With

    txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
    txtOS.Text = My.Computer.Info.OSFullName
    txtError.Text = FilterErrorText(m_Ex.ToString)

  End Sub

  Private Function FilterErrorText(ErrorText As String) As String

    ' Splitting on CR keeps the LF at the start of each line. The first line (the message) is
    ' kept, plus only the stack frames that carry source file info (".vb:").
    Dim astr = ErrorText.Split(CType(vbCr, Char()))
    Dim sb As New StringBuilder
    sb.Append(astr(0))

    For Each line In astr
      If line.Contains(".vb:") Then sb.Append(line)

    Next

    Return sb.ToString

  End Function

  Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click

    Try
      Dim Mail = "support@mail.example"
      Dim Subject = $"Error in {txtProgram.Text}"
      ' The body is URL-encoded whole, so each CRLF becomes %0D%0A, which mailto bodies need for
      ' line breaks. The error text holds bare LFs, since FilterErrorText split it on CR.
      Dim Body = Uri.EscapeDataString($"{txtProgram.Text} ver. {txtVersion.Text}{vbCrLf}Time: {txtTime.Text}{vbCrLf}OS: {txtOS.Text}{vbCrLf}{vbCrLf}{txtError.Text.Replace(vbLf, vbCrLf)}")

      Process.Start($"mailto:{Mail}?subject={Uri.EscapeDataString(Subject)}&body={Body}")

    Catch ex As Exception
      MessageBox.Show("Unable to create email")

    Finally
      ' The window closes whether or not a mail client opened.
      Close()

    End Try

  End Sub

End Class
