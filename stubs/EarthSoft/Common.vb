' Stand-in for the EDD processor's common library (EarthSoft.Common): messages, the current
' user's remembered values, folders, the password hash, the checksum, help and resources, and the
' logger. The password hash is a plain stand-in: SHA-256 of a fixed salt and the password, in
' Base64; like a real hash it cannot be turned back into the password.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace EarthSoft.Common

    Public Class Message
        Public Enum Type
            Info
        End Enum

        ''' <summary>
        ''' Shows a message box over the program's open windows; from a console run with no window
        ''' open, or with no display, the text goes to standard error instead, so nothing blocks.
        ''' </summary>
        Public Shared Function Show(ByVal text As String, ByVal type As Type, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) OrElse Application.OpenForms.Count = 0 Then
                Console.Error.WriteLine(text)
                Return DialogResult.OK
            End If
            Return MessageBox.Show(text, caption, buttons, MessageBoxIcon.Information, defaultButton)
        End Function

        Public Shared Function Show(ByVal ex As Exception) As DialogResult
            Return Show(ex.Message, Type.Info, "Error", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        End Function
    End Class

    ''' <summary>
    ''' Values remembered per user across runs, in a file in the user's folder.
    ''' </summary>
    Public Class CurrentUser
        Private ReadOnly _file As String

        Private Sub New(ByVal file As String)
            _file = file
        End Sub

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser(Path.Combine(Settings.GetLocalWorkingFolder, Environment.UserName & ".settings"))
        End Function

        Private Function Values() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            If File.Exists(_file) Then
                For Each line As String In File.ReadAllLines(_file)
                    Dim i As Integer = line.IndexOf(ControlChars.Tab)
                    If i > 0 Then result(line.Substring(0, i)) = line.Substring(i + 1)
                Next
            End If
            Return result
        End Function

        Public Function GetValue(ByVal key As String, ByVal defaultValue As String) As String
            Dim all As Dictionary(Of String, String) = Values()
            Return If(all.ContainsKey(key), all(key), defaultValue)
        End Function

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Dim all As Dictionary(Of String, String) = Values()
            all(key) = value
            Dim lines As New List(Of String)
            For Each pair As KeyValuePair(Of String, String) In all
                lines.Add(pair.Key & ControlChars.Tab & pair.Value)
            Next
            File.WriteAllLines(_file, lines)
        End Sub
    End Class

    Public Class Settings
        ''' <summary>
        ''' The processor's working folder: WELVORA_HOME when set, else a folder in the user's
        ''' application data.
        ''' </summary>
        Public Shared Function GetLocalWorkingFolder() As String
            Dim folder As String = Environment.GetEnvironmentVariable("WELVORA_HOME")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EDP")
            Directory.CreateDirectory(folder)
            Return folder
        End Function
    End Class

    Public Class Utilities
        Public Class [String]
            Private Const Salt As String = "edp.salt::"

            Public Shared Function ToUpper(ByVal value As Object) As System.String
                If value Is Nothing OrElse IsDBNull(value) Then Return System.String.Empty
                Return value.ToString.ToUpper
            End Function

            Public Shared Function HashPasswordSalt(ByVal password As System.String) As System.String
                Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
                    Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Salt & password)))
                End Using
            End Function
        End Class

        ''' <summary>
        ''' The MD5 checksum of a stream's bytes, as lower-case hex.
        ''' </summary>
        Public Class Checksum
            Private ReadOnly _value As System.String

            Public Sub New(ByVal stream As Stream)
                stream.Position = 0
                Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create
                    _value = BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLower
                End Using
            End Sub

            Public Overrides Function ToString() As System.String
                Return _value
            End Function
        End Class
    End Class

    Public Class Help
        ''' <summary>
        ''' The processor opens its help here; the stand-in has none and marks the request handled.
        ''' </summary>
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal e As HelpEventArgs)
            e.Handled = True
        End Sub
    End Class

    Public Class Resources
        ''' <summary>
        ''' The processor's shared strings; the stand-in has none.
        ''' </summary>
        Public Shared Function GetResourceManager(ByVal name As String) As System.Resources.ResourceManager
            Return Nothing
        End Function
    End Class

    Public Class log4net
        Public Shared Function GetLogger(ByVal type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

End Namespace
