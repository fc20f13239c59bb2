' Runs SQL scripts embedded in the assembly against a SqlConnection supplied by the caller. The
' form calls GetCountNewSubjects first and then, depending on the count, ExecuteUpdate. Each one
' opens the shared connection, runs one script with an 1800-second timeout and closes the
' connection again, so it must be closed between calls. QueryString loads the script text by
' resource name, and StatusMessage exposes the text ExecuteUpdate leaves for the form.
Imports System.Data.SqlClient

Imports System.IO
Namespace SubjectPatch
Public Class Pricing

    Private mobjConn As SqlConnection
    Dim statusText As String
    Dim progressStatus As Integer

    Public Property StatusMessage() As String
        Get
            Return statusText
        End Get
        Set(ByVal Value As String)
            statusText = Value
        End Set
    End Property

    Public Sub New(ByVal objconn As SqlConnection)

        mobjConn = objconn

    End Sub

    ''' <summary>
    ''' Returns the count script's scalar, or -1 when it is DBNull or cannot convert to Integer. A
    ''' query with no rows yields Nothing, which CInt turns into 0. Open runs before the Try, so an
    ''' Open failure reaches the caller directly.
    ''' </summary>
    Public Function GetCountNewSubjects() As Integer
        Dim objval As Object

        'Instanciate a Command object
        Dim objCmd As SqlCommand = New SqlCommand
        'Set the Command object properties
        objCmd.Connection = mobjConn
        objCmd.CommandType = CommandType.Text
        objCmd.CommandTimeout = 1800

        'Open connection
        objCmd.Connection.Open()
        Try
            objCmd.CommandText = QueryString("GetCount.sql")
            objval = objCmd.ExecuteScalar
        Finally
            ' Closing here lets ExecuteUpdate reopen the same connection, since opening an already
            ' open SqlConnection throws.
            objCmd.Connection.Close()
            objCmd.Dispose()
        End Try

        Try
            If objval Is DBNull.Value Then Return -1 Else Return CInt(objval)
        Catch
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the update script's scalar as the count of updated records; CInt of Nothing gives 0.
    ''' On a SqlException it shows a dialog, sets the failure status and returns the default 0.
    ''' Other exceptions propagate with the status still "Processing update...".
    ''' </summary>
    Public Function ExecuteUpdate() As Integer
        Dim intUpdatedRecords As Integer = 0

        Try
            statusText = "Processing update..."
            'Instanciate a Command object
            Dim objCmd As SqlCommand = New SqlCommand
            'Set the Command object properties
            objCmd.Connection = mobjConn
            objCmd.CommandType = CommandType.Text
            objCmd.CommandTimeout = 1800
            'Open connection
            objCmd.Connection.Open()

            objCmd.CommandText = QueryString("InsertSubject.sql")
            intUpdatedRecords = CInt(objCmd.ExecuteScalar)
            objCmd.Connection.Close()

            ' The form compares against this exact text to decide that the update succeeded.
            statusText = "The 2010 English I course has been patched."

            Return intUpdatedRecords

        Catch objException As SqlException
            'Database errors
            MessageBox.Show("Error executing new 2010 course update.", "Update Error", _
                                                                        MessageBoxButtons.OK, _
                                                                        MessageBoxIcon.Error)
            statusText = "Update failed, please contact technical support."
        Finally
            ' Closes the connection on both the success and the error path.
            mobjConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the embedded resource named "SubjectPatch." plus the script name, for example
    ''' "SubjectPatch.GetCount.sql". If no resource has that name the stream is Nothing, the
    ''' StreamReader constructor throws, the message goes to the console and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function QueryString(ByVal scriptName As String) As String
        Dim sql As New System.Text.StringBuilder
        Dim stream As Stream = Nothing
        Try
            Dim resourceName As String = "SubjectPatch." & scriptName
            stream = Me.GetType.Assembly.GetManifestResourceStream(resourceName)

            Try
                ' Open the embedded resource for reading.
                Dim sr As StreamReader = New StreamReader(stream)

                sql.Append(sr.ReadToEnd)
                sr.Close()

                Return sql.ToString

            Catch e As Exception
                Console.WriteLine("The file could not be read:")
                Console.WriteLine(e.Message)
            End Try

        Catch ex As Exception
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
        Finally
            If Not stream Is Nothing Then
                ' Closing in Finally releases the resource stream after both a successful read and
                ' a failed one.
                stream.Close()
            End If
        End Try
    End Function

End Class
End Namespace
