Imports System.Data.SqlClient
Imports System.IO
Imports SqlServerStub
Imports Xunit

Public Class SubjectPatchTests

    ''' <summary>
    ''' seed.sql must be copied beside the test assembly, since each TdsServer below reads it at
    ''' start.
    ''' </summary>
    Private Shared ReadOnly Seed As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.sql")

    ''' <summary>A connection as Apply Update builds it from an installed teacher application's config.</summary>
    Private Shared Function Connect(ByVal port As Integer) As SqlConnection
        Using form As New MainForm()
            Return form.GetSqlConnection("Data Source=127.0.0.1," & port & ";Initial Catalog=SOSH;Integrated Security=SSPI;")
        End Using
    End Function

    <Fact>
    Public Sub StartShowsTheFormWithItsPictureAndIcon()
        Dim form As MainForm = Global.SubjectPatch.My.Forms.MainForm
        Assert.Equal("SOS 2010 Course Update", form.Text)
        Assert.Equal(New System.Drawing.Size(60, 50), form.PictureBox1.Image.Size)
        Assert.Equal(16, form.Icon.Width)
    End Sub

    <Fact>
    Public Sub CloseEndsTheProgram()
        Dim form As New MainForm()
        form.Show()
        form.btnClose.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ApplyUpdatePatchesEveryStudentWithTheCourseOnce()
        ' Each test starts its own server on its own port, because earlier servers keep listening
        ' on background threads and would hold a shared port.
        Dim server As New TdsServer(Seed, 14331)
        Dim pricing As New SubjectPatch.Pricing(Connect(14331))
        Assert.Equal(9, pricing.GetCountNewSubjects())
        Assert.Equal(3, pricing.ExecuteUpdate())
        Assert.Equal("The 2010 English I course has been patched.", pricing.StatusMessage)
        ' Counting again after the update must give one more subject, 10 against the 9 before,
        ' from the same seeded data.
        Assert.Equal(10, pricing.GetCountNewSubjects())
    End Sub

    <Fact>
    Public Sub ADatabaseWithoutTheCourseCountsNoSubjects()
        Dim server As New TdsServer(Seed, 14332)
        ' The delete runs on the server's in-memory database, which the second connection below
        ' then sees without the course.
        Using connection As SqlConnection = Connect(14332), command As New SqlCommand("DELETE FROM Course", connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        Assert.Equal(0, New SubjectPatch.Pricing(Connect(14332)).GetCountNewSubjects())
    End Sub

    <Fact>
    Public Sub AnUnreachableServerRaisesSqlException()
        ' No test starts a server on 14339, so connecting there fails.
        Dim pricing As New SubjectPatch.Pricing(Connect(14339))
        Assert.Throws(Of SqlException)(Function() pricing.GetCountNewSubjects())
    End Sub

End Class
