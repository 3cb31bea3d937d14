Imports System.IO
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid
Imports Xunit

''' <summary>
''' The sign dialog driven as a user drives it; its file dialog and message boxes
''' are answered by xdotool.
''' </summary>
Public Class SignSubmitTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new temporary folder, so zip files and stored submissions
    ''' from one test never show up in another.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName

    Public Sub New()
        ' The variable is set before any form opens, so everything the test runs sees this
        ' instance's folder as WELVORA_HOME.
        Environment.SetEnvironmentVariable("WELVORA_HOME", _folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WELVORA_HOME", Nothing)
        ' Reload throws away in-memory settings changes, such as the submit URL set in Submit and
        ' the saved user and password, so the next test starts from the stored settings.
        My.MySettings.Default.Reload()
    End Sub

    Private Shared Function Open(ByVal efd As EddFormatDefinition) As SignSubmit
        Dim form As New SignSubmit(efd)
        form.Show()
        ' Pumping messages once lets the form's load and show handlers run before the test reads
        ' or sets its controls.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' The search covers nested containers; if no control has that name, index 0 throws and the
        ' test fails.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' An empty user string drives the missing-user path; the password, program and facility are
    ''' always the same.
    ''' </summary>
    Private Shared Sub Fill(ByVal form As Form, ByVal user As String)
        Find(Of TextBox)(form, "txtUser").Text = user
        Find(Of TextBox)(form, "txtPassword").Text = "secret"
        Find(Of UltraCombo)(form, "cbxProgramCode").Value = "SIRS"
        Find(Of UltraCombo)(form, "cbxFacility").Value = "DE-0001"
    End Sub

    Private Shared Sub WaitClosed(ByVal form As Form)
        Dim until As Date = Now.AddSeconds(60)
        ' Polls for up to 60 seconds, pumping messages so the submit can finish and close the
        ' form; on timeout it returns quietly and the assertions that follow report the failure.
        While Not form.IsDisposed AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ' Save writes a signed zip the zip loader reads back; with no user name it stops
    ' and writes nothing; a saved password comes back the next time and signs as before.
    <Fact>
    Public Sub SignAndSave()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt")
        Dim form As SignSubmit = Open(efd)
        Fill(form, "")
        ' The answer is queued before the click because the click blocks on the modal message box
        ' until Return dismisses it.
        Answer("key Return")
        Find(Of Button)(form, "btnSave").PerformClick()
        Assert.Empty(Directory.GetFiles(_folder, "*.zip"))

        Fill(form, "alice")
        Find(Of CheckBox)(form, "chkSavePassword").Checked = True
        Dim zip As String = Path.Combine(_folder, "signed.zip")
        ' Ctrl+A selects the file-name box, the path replaces it, the first Return saves and the
        ' second dismisses the message that follows.
        Answer("key ctrl+a", "type --delay 20 " & zip, "key Return", "key Return")
        Find(Of Button)(form, "btnSave").PerformClick()
        Assert.True(form.IsDisposed)

        Dim copy As EddFormatDefinition = Program.Load(zip)
        Assert.Equal(efd.Tables("Sample_v5").Rows.Count, copy.Tables("Sample_v5").Rows.Count)
        Assert.Equal("MW-1", copy.Tables("Location_v5").Rows(1)("sys_loc_code"))

        ' Only program and facility are set here, so the user name and password must come back
        ' from the saved settings.
        form = Open(efd)
        Assert.Equal("alice", Find(Of TextBox)(form, "txtUser").Text)
        Find(Of UltraCombo)(form, "cbxProgramCode").Value = "SIRS"
        Find(Of UltraCombo)(form, "cbxFacility").Value = "DE-0001"
        Dim again As String = Path.Combine(_folder, "again.zip")
        Answer("key ctrl+a", "type --delay 20 " & again, "key Return", "key Return")
        Find(Of Button)(form, "btnSave").PerformClick()
        ' Identical signature text shows the restored password signs the same way the typed one
        ' did.
        Assert.Equal(Signature(zip), Signature(again))
    End Sub

    Private Shared Function Signature(ByVal zip As String) As String
        Using archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(zip)
            ' GetEntry returns Nothing when the zip has no "signature" entry, and Open then
            ' throws.
            Using reader As New StreamReader(archive.GetEntry("signature").Open)
                Return reader.ReadToEnd
            End Using
        End Using
    End Function

    ' A known user's EDD goes in 4096-byte chunks and is stored whole; an unknown user
    ' is refused and nothing is stored.
    <Fact>
    Public Sub Submit()
        Dim store As String = Path.Combine(_folder, "store")
        ' The port matches the URL set below; users.txt next to the test binaries decides which
        ' users the server knows.
        Dim server As New SubmitServer(8766, store, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.txt"))
        server.Start()
        My.MySettings.Default("edpSubmit_Url") = "http://127.0.0.1:8766/"
        Try
            Dim efd As EddFormatDefinition = LoadData("Location_v5.txt")
            ' The 500 added rows make the EDD larger than one 4096-byte chunk.
            For i As Integer = 1 To 500
                efd.Tables("Location_v5").Rows.Add("L-" & i, Guid.NewGuid.ToString)
            Next
            Dim form As SignSubmit = Open(efd)
            Fill(form, "mallory")
            Answer("key Return")
            Find(Of Button)(form, "btnSubmit").PerformClick()
            WaitClosed(form)
            ' A refused submit may leave the store folder uncreated, so the check passes whether
            ' the folder is missing or empty.
            Assert.False(Directory.Exists(store) AndAlso Directory.GetFiles(store).Length > 0)

            form = Open(efd)
            Fill(form, "alice")
            Answer("key Return")
            Find(Of Button)(form, "btnSubmit").PerformClick()
            WaitClosed(form)
            ' Single fails unless exactly one file was stored.
            Dim stored As String = Directory.GetFiles(store).Single()
            Assert.True(New FileInfo(stored).Length > 4096)
            Assert.EndsWith(".DE-0001.WELVORA_v5_.zip", stored)
            ' 503 is the 500 added rows plus the 3 loaded from Location_v5.txt.
            Assert.Equal(503, Program.Load(stored).Tables("Location_v5").Rows.Count)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            server.Stop()
        End Try
    End Sub

    ' The programs come from dt_facility; a program shows only its facilities, and a
    ' facility not under the new program is cleared.
    <Fact>
    Public Sub ProgramAndFacility()
        Dim form As SignSubmit = Open(Program.Load())
        Dim programs As UltraCombo = Find(Of UltraCombo)(form, "cbxProgramCode")
        Dim facilities As UltraCombo = Find(Of UltraCombo)(form, "cbxFacility")
        Assert.Equal({"SIRS", "TANKS"}, programs.Items.Cast(Of String))
        ' The facility list stays disabled until a program is chosen.
        Assert.False(facilities.Enabled)

        programs.Value = "TANKS"
        Assert.True(facilities.Enabled)
        Assert.Equal({"DE-0003  Seaford Tank Farm"}, facilities.Items.Cast(Of String))
        facilities.Value = "DE-0003"
        programs.Value = "SIRS"
        Assert.Equal({"DE-0002  Dover Plant", "DE-0001  Wilmington Yard"}, facilities.Items.Cast(Of String))
        ' DE-0003 is not under SIRS, so the facility is cleared.
        Assert.Equal(String.Empty, facilities.Text)
        form.Close()
    End Sub

End Class
