' Runs a one-button Windows Forms tool that checks a course database and, when the row count shows
' it is needed, applies a SQL patch. Clicking Execute reads the connection string from the teacher
' application's XML config, found at a default path or picked by the user, and turns it into a
' SqlConnection for Pricing. Pricing first runs an embedded count script, and the count decides
' whether the update script runs. The form reports the outcome through the status bar and message
' boxes. Both buttons are disabled while processing, and the Finally block re-enables Close
' however the run ends.
Imports System.IO
Imports SubjectPatch.SubjectPatch


Public Class MainForm

    ''' <summary>
    ''' Created anew on each Execute click; it holds the one connection used for both the count
    ''' query and the update.
    ''' </summary>
    Private pricing As SubjectPatch.Pricing
    ''' <summary>
    ''' Used as both the DES key and the IV in DecryptString; DES needs exactly 8 bytes, so this
    ''' must stay eight ASCII characters.
    ''' </summary>
    Private Const ENCRYPTSTRING_KEY As String = "CHANGEME"

    '''<summary>The main entry point for the application.</summary>
    <STAThread()> Public Shared Sub Main()
        ' Runs the default form instance until it closes; Application.Exit from the Close button
        ' ends this loop.
        System.Windows.Forms.Application.Run(My.Forms.MainForm)
    End Sub

    <System.Security.Permissions.StrongNameIdentityPermission(System.Security.Permissions.SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>Retrieves the database connection string by parsing the app config file.</summary>
    ''' <remarks>Returns empty string if we are unable to read the connection string.</remarks>
    Private Function GetConnectionString() As String
        ' Any failure here lands in the Catch and returns String.Empty, which the Execute handler
        ' treats as a reason to stop. That includes a config with no ConnectionString entry, where
        ' node is Nothing and reading its attributes throws.
        Try

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Me.Refresh()
            Dim node As System.Xml.XmlNode
            Dim xmlDoc As New System.Xml.XmlDocument
            ' Stops the loader from resolving external DTDs or entities while reading the config.
            xmlDoc.XmlResolver = Nothing

            Dim appConfigPath As String = Me.GetAppConfigPath()
            ' Nothing comes back when the user cancels the dialog or the chosen executable has no
            ' .config file beside it; both fall through to the error box below.
            If Not appConfigPath Is Nothing Then
                xmlDoc.Load(appConfigPath)
                ' The XPath matches an add element with key ConnectionString under any parent, as
                ' in appSettings; only the first match is used.
                node = xmlDoc.SelectSingleNode("//*/add[@key='ConnectionString']")
                Return node.Attributes.GetNamedItem("value").Value()
            End If

            MessageBox.Show("Error retrieving the database connection string.", "", _
                                                                                MessageBoxButtons.OK, _
                                                                                MessageBoxIcon.Error)
            Return String.Empty
        Catch ex As Exception
            MessageBox.Show("Error retrieving the database connection.", "Connection Error", _
                                                                        MessageBoxButtons.OK, _
                                                                        MessageBoxIcon.Error)
            Return String.Empty
        End Try


    End Function

    ''' <summary>Locates the application config path or prompts the user to locate it if not found.</summary>
    Private Function GetAppConfigPath() As String
        ' Uses the default install location when that file exists. Otherwise it asks the user for
        ' the executable and appends ".config", so C:\App\X.exe becomes C:\App\X.exe.config.
        Dim configPath As String
        Try
            configPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\BELVONO\Switched-On Schoolhouse 2010 Home\SOSHApp.exe.config"
            If Not File.Exists(configPath) Then
                Dim ofd As New OpenFileDialog
                With ofd
                    .Title = "Locate the SOS 2010 Home Teacher application (SOSHApp.exe)"
                    .Multiselect = False
                    .CheckFileExists = True
                    .RestoreDirectory = True
                    .Filter = "Teacher App (SOSHApp.exe)|SOSHApp.exe"
                    .InitialDirectory = "C:\"
                End With
                If (ofd.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    Me.Refresh()
                    ' The dialog only guarantees that the executable exists, so the config beside
                    ' it is checked separately.
                    If File.Exists(ofd.FileName & ".config") Then
                        configPath = ofd.FileName & ".config"
                    Else
                        configPath = Nothing
                    End If
                Else
                    configPath = Nothing
                End If
            End If

            ' Sets the wait cursor again after the dialog so it shows while the caller loads the
            ' XML.
            Cursor.Current = Cursors.WaitCursor

            Return configPath
        Catch
        End Try
    End Function

    Public Function GetSqlConnection(ByVal strConnection As String) As System.Data.SqlClient.SqlConnection
        Dim index As Integer

        ' Requires "catalog", in any case, somewhere after position 0; otherwise the user sees an
        ' error and the function returns Nothing, which the Execute handler treats as stop.
        If strConnection.ToLower.IndexOf("catalog") > 0 Then
            ' Cuts out the first exact, case-sensitive match (25 characters), so "Data
            ' Source=X;Integrated Security=SSPI;Initial Catalog=Y" becomes "Data Source=X;Initial
            ' Catalog=Y". A match at index 0 is left in place.
            index = strConnection.IndexOf("Integrated Security=SSPI;")
            If index > 0 Then
                strConnection = strConnection.Remove(index, 25)
            End If
            ' The connection is returned unopened; Pricing opens and closes it around each query.
            Return New System.Data.SqlClient.SqlConnection(strConnection + DecryptString(""))
        Else
            MessageBox.Show("Cannot read connection string from app config file.", "Connection Error", _
                                                                            MessageBoxButtons.OK, _
                                                                            MessageBoxIcon.Error)
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Turns a hex string into bytes, two characters per byte, then DES-decrypts them with the
    ''' constant as both key and IV. For example, "0A1F" gives lastByteIndex 1 and the bytes 0x0A
    ''' and 0x1F. Each decrypted byte becomes one character through Chr, so the result is treated as
    ''' single-byte text.
    ''' </summary>
    <System.Security.Permissions.StrongNameIdentityPermission(System.Security.Permissions.SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function DecryptString(ByVal strToDecrypt As String) As String
        If strToDecrypt = String.Empty Then Return String.Empty
        Dim des As System.Security.Cryptography.DESCryptoServiceProvider = New System.Security.Cryptography.DESCryptoServiceProvider
        ' The input is expected to have an even length, with each pair of hex digits giving one
        ' byte.
        Dim lastByteIndex As Integer = CInt((strToDecrypt.Length / 2) - 1)
        Dim byteInput(lastByteIndex) As Byte
        Dim memOut As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim sOutput As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim i As Integer

        For i = 0 To lastByteIndex
            Dim sBlock As String = strToDecrypt.Substring(i * 2, 2)
            Dim ByteIn As Integer = Convert.ToInt32(sBlock, 16)
            byteInput(i) = CByte(ByteIn)
        Next


        des.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
        des.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
        ' Write mode pushes the ciphertext through the decryptor, and the plaintext collects in
        ' memOut.
        Dim cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(memOut, des.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)

        cs.Write(byteInput, 0, byteInput.Length)
        ' The final block is decrypted here and its padding removed; bad data or a wrong key
        ' throws CryptographicException at this point.
        cs.FlushFinalBlock()
        ' Convert the decrypted bytes to a string.
        For Each b As Byte In memOut.ToArray
            sOutput.Append(Chr(b))
        Next

        Return sOutput.ToString
    End Function

    ''' <summary>
    ''' The count from Pricing picks the path. A count of 9 runs the update, above 9 means the patch
    ''' is already applied, and 0 means the course is not present. Anything else, including the -1
    ''' Pricing returns for a null or non-numeric count, reports failure.
    ''' </summary>
    Private Sub btnExecute_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles btnExecute.Click
        Try

            Dim connectionString As String = Me.GetConnectionString()
            ' Exit Try still runs the Finally, so Close is re-enabled on these early exits, and
            ' Execute stays enabled for another try.
            If connectionString = String.Empty Then Exit Try
            Dim sqlConnection As System.Data.SqlClient.SqlConnection = Me.GetSqlConnection(connectionString)
            If sqlConnection Is Nothing Then Exit Try
            pricing = New SubjectPatch.Pricing(sqlConnection)
            btnExecute.Enabled = False
            btnClose.Enabled = False
            statusBar.Text = "Processing..."

            'find out if this is already installed
            Dim intNewSubjectsCount As Integer
            Dim updated As Integer
            intNewSubjectsCount = pricing.GetCountNewSubjects()
            If intNewSubjectsCount = 9 Then

                updated = pricing.ExecuteUpdate
                statusBar.Text = pricing.StatusMessage
                ' Success is judged by the exact text Pricing assigns after an update, so the two
                ' strings must stay identical. On a SqlException Pricing sets a failure text and
                ' returns 0, so no dialog appears.
                If pricing.StatusMessage = "The 2010 English I course has been patched." Then
                    btnExecute.Enabled = False
                    If updated > 0 Then
                        MessageBox.Show("English I was patched for " & updated & " student(s).  If you have assigned due dates for this course, open the teacher application and regenerate due dates for all students with this course assigned.", "Regenerate due dates", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    End If
                End If
            ElseIf intNewSubjectsCount > 9 Then
                statusBar.Text = "The 2010 English I course has already been patched.  Installation cancelled."

            ElseIf intNewSubjectsCount = 0 Then
                ' not yet installed
                statusBar.Text = "2010 English I is not installed. This patch is not needed."
            Else
                statusBar.Text = "Update failed, please contact technical support."
            End If
            ' Every path that reached the count query leaves Execute disabled.
            btnExecute.Enabled = False

        Catch objException As System.Data.SqlClient.SqlException
            'SQL errors
            MessageBox.Show("Could not connect to database.", "Connection Error", _
                                                                       MessageBoxButtons.OK, _
                                                                       MessageBoxIcon.Error)
            ' A SqlException here comes from opening the connection or running the count script,
            ' because ExecuteUpdate catches its own SQL errors.
            statusBar.Text = "Database connection failed."
            Exit Sub
        Finally
            btnClose.Enabled = True
        End Try


    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles btnClose.Click
        ' Ends the message loop started in Main.
        Application.Exit()
    End Sub


End Class
