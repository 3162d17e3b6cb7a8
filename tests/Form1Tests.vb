Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class Form1Tests

    Private ReadOnly installFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Registry.SetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", installFolder)
    End Sub

    <Fact>
    Public Sub StartCreatesTheInstallFolderAndShowsIt()
        Dim form As New Form1()
        form.Show()
        form.Timer1.Stop()
        Assert.True(Directory.Exists(installFolder))
        Assert.Equal(installFolder, form.lblPath.Text)
        Assert.Equal("Install", form.Button1.Text)
        Assert.Equal("T3CP Starter: Checking for updates", form.Label1.Text)
        Assert.NotNull(form.PictureBox1.Image)
        form.Close()
    End Sub
End Class
