Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration


Partial Public Class Account_Login
    Inherits Page

    Protected WithEvents TextBox1 As TextBox
    Protected WithEvents TextBox2 As TextBox
    Protected WithEvents Label1 As Label

    ''' <summary>
    ''' Looks up the row whose text column equals the trimmed first box, then logs in only if its
    ''' trimmed psw equals the trimmed second box and its webo flag is true.
    ''' </summary>
    Protected Sub trylogin(sender As Object, e As EventArgs)

        Dim post1 As String = Trim(TextBox1.Text)
        Dim post2 As String = Trim(TextBox2.Text)

        Using connection = New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim command1 As New SqlCommand("SELECT text, psw, webo FROM login9 where text = @text;", connection)
            ' The name goes in as a parameter, so it is never spliced into the SQL text.
            command1.Parameters.AddWithValue("@text", post1)
            connection.Open()
            Dim reader As SqlDataReader = command1.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(2))
                    Dim resstr As String = Trim(reader.GetString(1))
                    Dim resstr2 As Boolean = reader.GetBoolean(2)
                    ' Both sides are trimmed, so a stored "abc  " matches a typed " abc".
                    If resstr = post2 And resstr2 = True Then
                        ' Later pages read these session keys; Response.Redirect then ends the
                        ' response, so no further rows are read.
                        Session("identy") = "Yes"
                        Session("usverr") = post1
                        Response.Redirect("~/Default.aspx")
                    Else
                        ' A failing row only sets the message; the loop goes on to any further
                        ' rows with the same name.
                        Label1.Text = "Неправильные имя пользователя или пароль!"
                    End If
                End While
            Else
                Console.WriteLine("No rows found.")
                Label1.Text = "Неправильные имя пользователя или пароль!"
            End If
            reader.Close()
            connection.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Returns Nothing when the name is absent from the connectionStrings section.
    ''' </summary>
    Private Shared Function GetConnectionStringByName(name As String) As String
        ' Assume failure.
        Dim returnValue As String = Nothing

        ' Look for the name in the connectionStrings section.
        Dim settings As ConnectionStringSettings =
            ConfigurationManager.ConnectionStrings(name)

        ' If found, return the connection string.
        If settings IsNot Nothing Then
            returnValue = settings.ConnectionString
        End If

        Return returnValue
    End Function

End Class
