Imports System.Windows.Forms

Public Class MainFormTests
    Private Shared Function ShowForm(ByVal source As String, ByVal image As String, ByVal target As String) As MainForm
        Dim form As New MainForm()
        form.Show()
        form.SourceTextBox.Text = source
        form.ImageTextBox.Text = image
        form.TargetTextBox.Text = target
        form.AddTargetButton.PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub StartSessionCopiesAndSavesACompleteSession()
        Dim source As String = RandomFile("form.src", 2 * 1048576 + 512)
        Dim image As String = TempPath("form.img")
        Dim target As String = TempPath("form.copy")
        Using form As MainForm = ShowForm(source, image, target)
            form.BufferedCheckBox.Checked = True
            form.StartSession().Join()
            Application.DoEvents()
            Assert.Contains(Path.GetFileName(image), form.ReportTextBox.Text)

            form.ReportTextBox.Clear()
            Assert.Null(form.StartSession())
            Assert.Contains(target, form.ReportTextBox.Text)
        End Using
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(image))
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))

        Dim session As New SystemReport()
        session.Load(image & ".xml")
        Assert.True(session.IsComplete)
        Assert.Equal(SystemReport.LaunchMode.Buffered, session.Mode)
        Assert.Equal(0, session.Partitions(SystemReport.RunState.Unreadable).GetRangeCount())
        Assert.Equal(Md5(source), session.Targets(0).GetHash())
    End Sub

    <Fact>
    Public Sub StartSessionResumesAnAbortedCopyInTheSameWindow()
        Dim source As String = RandomFile("abort.src", 32 * 1048576)
        Dim image As String = TempPath("abort.img")
        Dim target As String = TempPath("abort.copy")
        Using form As MainForm = ShowForm(source, image, target)
            Dim copier As Threading.Thread = form.StartSession()
            Threading.SpinWait.SpinUntil(Function() ImageCopier._state = ImageCopier.CopyState.Running)
            form.OwnedForms(0).Close()
            copier.Join()
            Application.DoEvents()

            form.StartSession().Join()
            Application.DoEvents()
            Dim hash As String = BitConverter.ToString(Md5(source))
            For start As Integer = 1 To 2
                form.ReportTextBox.Clear()
                Assert.Null(form.StartSession())
                Assert.Contains(hash, form.ReportTextBox.Text)
            Next
        End Using
        Assert.Equal(Md5(source), Md5(image))
        Assert.Equal(Md5(source), Md5(target))

        Dim session As New SystemReport()
        session.Load(image & ".xml")
        Assert.True(session.IsComplete)
        Assert.Equal(Md5(source), session.Targets(0).GetHash())
    End Sub
End Class
