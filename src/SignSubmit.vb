' Shows a dialog that signs an EDD package with the user's credentials and either saves it to a
' chosen file or uploads it to the server. Both buttons run SignSubmitEdd, which checks the
' inputs, hashes the password where needed and stores or clears the remembered credentials. Save
' then writes the file directly. Submit hands off to a background worker that logs in, signs into
' memory, uploads in 4096-byte chunks and finalises with a checksum, reporting progress back to
' the UI thread. Closing the form while that worker runs requests cancellation, and the completion
' handler uses the shared IsCancelled flag to decide whether to close the form.
Imports System.IO
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports log4net

#Region " Sign Submit "

''' <summary>
''' Sign and submit EDD
''' </summary>
Public Class SignSubmit

#Region " Declarations "

    ''' <summary>
    ''' Set once in the constructor; supplies the schema id, the package tables, the signing routine
    ''' and the submit service used throughout the form.
    ''' </summary>
    Public EddFormat As EddFormatDefinition      ' save Edd Format Definition for edd save

    ''' <summary>
    ''' Distinct program codes from dt_facility, built on the first load and reused if the form is
    ''' loaded again.
    ''' </summary>
    Dim dtProgramCodes As DataTable = Nothing
    ''' <summary>
    ''' Set in Sign_Load only when the package has a dt_facility table; without it the program and
    ''' facility combos are never bound and program-code changes are ignored.
    ''' </summary>
    Dim hasFacilityTable As Boolean = False

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Create the form for submitting EDDs
    ''' </summary>
    Public Sub New(ByVal efd As EddFormatDefinition)
        MyBase.New()

        InitializeComponent()

        ' Add HelpRequested event handler 
        AddHandler HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested

        EddFormat = efd
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Handles the submission of an EDD to the server.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        SignSubmitEdd(SignSubmitType.Submit)
    End Sub

    ''' <summary>
    ''' Saves a copy of the EDD indicated by the user.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        statusStrip.Panels("progressBar").Visible = True
        SignSubmitEdd(SignSubmitType.Save)
    End Sub


    ''' <summary>
    ''' Sign and package the EDD 
    ''' </summary>
    Private Sub SignSubmitEdd(ByVal type As SignSubmitType)
        Dim dlgFile As SaveFileDialog = New SaveFileDialog
        Dim u As CurrentUser = CurrentUser.GetCurrentUser
        ' Every stored setting key starts with the schema id, so each EDD format keeps its own
        ' remembered user, password and checkbox state.
        Dim prefix As String = EddFormat.Schema.Id

        Try
            Cursor.Current = Cursors.WaitCursor
            statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0

            UserName = txtUser.Text.Trim()
            Pwd = txtPassword.Text.Trim()

            If UserName.Length = 0 Then
                Message.Show("Invalid User name", Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                txtUser.Focus()
                Exit Sub
            End If
            If Pwd.Length = 0 Then
                Message.Show("Invalid Password", Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                txtPassword.Focus()
                Exit Sub
            End If
            ' The facility combo's tooltip text serves as the prompt shown to the user.
            If cbxFacility.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(cbxFacility), Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                cbxFacility.Focus()
                Exit Sub
            End If

            ' A non-null Tag means the box still holds the stored value from Sign_Load, which is
            ' already hashed; hashing it again would produce a different value.
            If txtPassword.Tag Is Nothing Then
                HashedPwd = Utilities.String.HashPasswordSalt(Pwd)
            Else
                HashedPwd = Pwd
            End If

            ' When unchecked, the saved user and password are left in storage; only the flag turns
            ' False, and that alone stops Sign_Load from prefilling them.
            If chkSavePassword.Checked Then
                u.SetValue(prefix & "_SignedEDDUser", UserName)
                u.SetValue(prefix & "_SignedEDDPassword", HashedPwd)
                u.SetValue(prefix & "_SignedEDDSaveChecked", "True")
            Else
                u.SetValue(prefix & "_SignedEDDSaveChecked", "False")
            End If

            Select Case type
                Case SignSubmitType.Submit
                    statusStrip.Panels("progressBar").Visible = True
                    ' Returns at once, so the Finally block below resets the cursor and clears the
                    ' status text while the upload is still running.
                    BackgroundWorker1.RunWorkerAsync()
                Case SignSubmitType.Save
                    With dlgFile
                        .InitialDirectory = Settings.GetLocalWorkingFolder
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        ' Name is the current time as yyyyMMdd HHmm, then the facility text, the
                        ' schema id, the literal v5_ and the submit type; DoWork builds the same
                        ' name with .zip added.
                        .FileName = String.Format("{0:yyyyMMdd HHmm}.{1}.{2}_{3}{4}", DateTime.Now, cbxFacility.Text, EddFormat.Schema.Id, "v5_", GetSubmitType)
                        ' A cancelled dialog clears the name so the length check below skips the
                        ' save.
                        If .ShowDialog = DialogResult.Cancel Then
                            .FileName = String.Empty
                        End If
                    End With
                    If dlgFile.FileName.Length > 0 Then
                        ' The form closes only when SignAndSave returns True; on False it stays
                        ' open with no message.
                        If EddFormat.SignAndSave(dlgFile.FileName, UserName, HashedPwd) Then
                            Message.Show("EDD Signed and Saved", Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                            Me.Close()
                        End If
                    End If
            End Select

        Catch ex As Exception
            Message.Show(ex)
        Finally
            Cursor.Current = Cursors.Default
            statusStrip.Panels("statusText").Text = String.Empty
        End Try
    End Sub


    ''' <summary>
    ''' Either radio button being checked gives "MERGE"; if neither is checked the empty string is
    ''' returned and the file name simply ends after "v5_".
    ''' </summary>
    Private Function GetSubmitType() As String
        Dim submitType As String = String.Empty
        If rbFirstTime.Checked Then
            submitType = "MERGE"
        ElseIf rbAdditional.Checked Then
            submitType = "MERGE"
        End If
        Return submitType
    End Function

    ''' <summary>
    ''' Authenticate the user and submit the EDD to the server.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim filename As String = String.Format("{0:yyyyMMdd HHmm}.{1}.{2}_{3}{4}.zip", DateTime.Now, cbxFacility.Text, EddFormat.Schema.Id, "v5_", GetSubmitType)
            ' Each call to the server below goes through this one object, and the pid it returns
            ' from authentication ties the chunks and the final call together.
            Dim edpSubmit As EarthSoft.enterprise.earthsoft.com.edpSubmit = EddFormat.CustomHandler.edpSubmit

            ' Cancellation, requested from FormClosing, is checked before each stage and before
            ' each chunk, so a close takes effect at the next checkpoint rather than mid-call.
            If BackgroundWorker1.CancellationPending = True Then Exit Sub
            BackgroundWorker1.ReportProgress(0, "Authentication ...")
            Application.DoEvents()
            ' The server is given the plain trimmed password, while signing below uses HashedPwd.
            Dim pid As String = edpSubmit.authenticateUser(UserName, Pwd)
            If String.IsNullOrEmpty(pid) Then
                Message.Show("Your Username and Password were not accepted by the server.  Please try again.", Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End If

            If BackgroundWorker1.CancellationPending = True Then Exit Sub
            BackgroundWorker1.ReportProgress(0, "Packaging EDD ...")
            Application.DoEvents()
            Dim memStream As MemoryStream = New MemoryStream
            ' The signed package is built entirely in memory so it can be sliced into chunks and
            ' checksummed without a temporary file.
            If Not EddFormat.SignAndSave(memStream, UserName, HashedPwd) Then
                Message.Show("Unable to zip EDD.  Please try again.", Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End If

            If BackgroundWorker1.CancellationPending = True Then Exit Sub
            BackgroundWorker1.ReportProgress(0, "Sending EDD ...")
            Application.DoEvents()

            Dim buffer As Byte() = memStream.ToArray
            Dim size As Integer = buffer.Length
            Dim sent As Integer, reportedShare As Double
            sent = 0
            reportedShare = 0

            ' Example with 10000 bytes: two full chunks bring sent to 8192 and report 40 and 81;
            ' the remaining 1808 bytes go in the short branch, which reports 100 and leaves the
            ' loop. With 8192 bytes the short branch never runs, and the 1% check reports
            ' CInt(1*100) = 100 instead.
            While sent < size

                If BackgroundWorker1.CancellationPending = True Then Exit Sub

                Dim bufferChunk As Byte()
                ' A remainder of exactly 4096 bytes goes through the full-chunk branch; only a
                ' shorter tail is copied into a right-sized array.
                If size - sent < 4096 Then
                    ReDim bufferChunk(size - sent - 1)
                    Array.Copy(buffer, sent, bufferChunk, 0, size - sent)

                    edpSubmit.sendBytes(pid, 0, bufferChunk.Length, bufferChunk)
                    ' update progress bar at end
                    BackgroundWorker1.ReportProgress(100)

                    Exit While
                Else
                    ReDim bufferChunk(4096 - 1)
                    Array.Copy(buffer, sent, bufferChunk, 0, 4096)
                End If

                edpSubmit.sendBytes(pid, 0, bufferChunk.Length, bufferChunk)

                ' Advancing by the full 4096 is exact here, because the short final chunk leaves
                ' the loop before this line.
                sent = sent + 4096
                ' Progress is reported only after the share has grown by at least one percentage
                ' point since the last report, which limits UI updates on large files.
                If (sent / size) - reportedShare >= 0.01 Then
                    'send 1% updates 
                    BackgroundWorker1.ReportProgress(CInt((sent / size) * 100))
                    reportedShare = sent / size
                End If
            End While

            ' The checksum covers the whole in-memory package and is sent with the file name so
            ' the server can confirm that the chunks arrived intact.
            Dim chk As Utilities.Checksum = New Utilities.Checksum(memStream)

            ' A failure in the final call is logged and shown here, so it does not reach the outer
            ' handler.
            Try
                edpSubmit.sendBytesFinal(pid, filename, chk.ToString)
            Catch ex As Exception
                log.Error(ex.Message, ex)
                Message.Show("A failure occurred while transmitting the EDD, please try again." + Environment.NewLine + ex.Message, Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End Try


            BackgroundWorker1.ReportProgress(0, "Complete.")
            Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", filename), Message.Type.Info, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)

        Catch ex As Exception
            ' The exception is passed as the progress state so that the ProgressChanged handler
            ' displays it.
            BackgroundWorker1.ReportProgress(0, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user state selects the target: an exception is shown, a string replaces the status text
    ''' (an empty one clears it), and no state at all means a bare percentage for the progress bar.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If TypeOf e.UserState Is Exception Then
            Message.Show(CType(e.UserState, Exception))
        Else
            Dim newText As String = CStr(e.UserState)
            If newText Is Nothing Then
                statusStrip.Panels("progressBar").ProgressBarInfo.Value = e.ProgressPercentage
            Else
                statusStrip.Panels("statusText").Text = newText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after every return from DoWork, including the early exits after a failed login or
    ''' packaging error, so the form closes in those cases too unless a close had requested
    ''' cancellation.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        statusStrip.Panels("progressBar").Visible = False

        If Not IsCancelled Then
            Me.Close()
        Else
            ' Resetting the flag lets a later submit close the form normally when it finishes.
            IsCancelled = False
        End If
    End Sub

    Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim u As CurrentUser = CurrentUser.GetCurrentUser
        Dim prefix As String = EddFormat.Schema.Id

        statusStrip.Panels("statusText").Text = String.Empty

        ' Fields are prefilled only when the flag is "True", and the user name only when the
        ' stored password is non-empty. The stored value is already the hash, so the Tag marks it
        ' to be signed with unchanged.
        If u.GetValue(prefix & "_SignedEDDSaveChecked", String.Empty) = "True" Then
            Dim savedPwd As String = u.GetValue(prefix & "_SignedEDDPassword", String.Empty)
            txtPassword.Text = savedPwd
            txtPassword.Tag = savedPwd
            If txtPassword.Text.Length > 0 Then
                txtUser.Text = u.GetValue(prefix & "_SignedEDDUser", String.Empty)
                chkSavePassword.Checked = True
            Else
                chkSavePassword.Checked = False
            End If
        End If

        statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0

        ' Program and facility selection is set up only when the package carries a dt_facility
        ' table.
        If EddFormat.package.Tables.Contains("dt_facility") Then
            hasFacilityTable = True
        End If

        If hasFacilityTable Then
            If dtProgramCodes Is Nothing Then
                Dim view As DataView = New DataView(EddFormat.package.Tables("dt_facility"))
                ' ToTable with distinct set keeps one row per program_code and no other columns.
                dtProgramCodes = view.ToTable(True, "program_code")
            End If

            cbxProgramCode.DataSource = dtProgramCodes
            cbxProgramCode.DisplayLayout.Bands(0).ColHeadersVisible = False
            cbxProgramCode.DisplayLayout.Bands(0).Columns("program_code").Width = cbxProgramCode.Width

            cbxProgramCode.DisplayLayout.Bands(0).SortedColumns.Add("program_code", False)

            For Each column As Infragistics.Win.UltraWinGrid.UltraGridColumn In cbxProgramCode.DisplayLayout.Bands(0).Columns
                If column.Key.ToLower = "program_code" Then
                    column.Hidden = False
                Else
                    column.Hidden = True
                End If
            Next

            cbxFacility.DataSource = EddFormat.package.Tables("dt_facility")
            cbxFacility.DisplayLayout.Bands(0).ColumnFilters.ClearAllFilters()
            cbxFacility.ValueMember = "facility_code"
            cbxFacility.DisplayLayout.Bands(0).SortedColumns.Add("facility_name", False)
            cbxFacility.Value = String.Empty
            ' The facility combo stays disabled and empty until a program code is chosen.
            cbxFacility.Enabled = False

            For Each column As Infragistics.Win.UltraWinGrid.UltraGridColumn In cbxFacility.DisplayLayout.Bands(0).Columns
                If column.Key.ToLower = "facility_code" OrElse column.Key.ToLower = "facility_name" Then
                    column.Hidden = False
                Else
                    column.Hidden = True
                End If
            Next
        End If
    End Sub

    Private Sub txtPassword_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Any keystroke marks the password as typed by the user, so SignSubmitEdd hashes it
        ' instead of reusing the stored hash.
        txtPassword.Tag = Nothing
    End Sub
#End Region

#Region " Private "

    ''' <summary>
    ''' Passing the empty string asks the shared resource helper for its manager under that name.
    ''' </summary>
    Private resource As System.Resources.ResourceManager = Resources.GetResourceManager("")
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    ''' <summary>
    ''' Either the hash of the typed password or the stored hash, used both for signing and for
    ''' saving.
    ''' </summary>
    Private HashedPwd As String = String.Empty
    ''' <summary>
    ''' Set by FormClosing when a close arrives during an upload, and read and reset in
    ''' RunWorkerCompleted.
    ''' </summary>
    Private IsCancelled As Boolean = False
    Private Shared log As ILog = EarthSoft.Common.log4net.GetLogger(GetType(SignSubmit))

    Private Enum SignSubmitType
        Save
        Submit
    End Enum
#End Region

    Private Sub SignSubmit_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Cancellation is only requested here; the worker stops at its next checkpoint and the
        ' close itself is not cancelled.
        If BackgroundWorker1.IsBusy() Then
            BackgroundWorker1.CancelAsync()
            IsCancelled = True
        End If
    End Sub

#Region "Program Code Events "

    Private Sub cbxProgramCode_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxProgramCode.ValueChanged
        If Not hasFacilityTable Then Exit Sub

        ' Earlier program-code filters are removed first so only the newly chosen code applies.
        cbxFacility.Rows.ColumnFilters.ClearAllFilters()

        If cbxProgramCode.Text = String.Empty Then
            cbxFacility.Value = String.Empty
            cbxFacility.Enabled = False
        Else
            cbxFacility.Enabled = True
            cbxFacility.Rows.ColumnFilters.Item("program_code").FilterConditions.Add(Infragistics.Win.UltraWinGrid.FilterComparisionOperator.Equals, cbxProgramCode.Value)
            ' Single quotes are doubled for the DataTable filter syntax, so a code such as O'Brien
            ' becomes O''Brien. If the current facility does not belong to the new program, the
            ' selection is cleared rather than left on a hidden row.
            If EddFormat.package.Tables("dt_facility").Select(String.Format("program_code='{0}' and facility_code='{1}'", cbxProgramCode.Text.Replace("'", "''"), cbxFacility.Text.Replace("'", "''"))).Length = 0 Then
                cbxFacility.Value = String.Empty
            End If
        End If
    End Sub

    Private Sub cbxFacility_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles cbxFacility.InitializeLayout
        ' Sizes the columns to fit the rows currently visible when the grid layout is first set
        ' up.
        cbxFacility.DisplayLayout.Bands(0).PerformAutoResizeColumns(False, Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows)
    End Sub

    Private Sub cbxProgramCode_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles cbxProgramCode.InitializeLayout
        cbxProgramCode.DisplayLayout.Bands(0).PerformAutoResizeColumns(False, Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows)
    End Sub
#End Region

End Class

#End Region
