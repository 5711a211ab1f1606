' Reacts to a change in the first drop-down list by choosing which of three grids is visible,
' resetting a group of session values and rebuilding the SQL behind each grid. It first reads the
' current user's row from login9, then that row's parent entry, then a value from rekv chosen by
' the second drop-down, and stores what it finds in session. The viv flag from login9 decides
' whether the grids show every row for the organisation or only rows where one of pop1 to pop5
' matches given values. The third drop-down picks a status filter, and all three grids are then
' rebound so they run the new commands.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on postback after DropDownList1 changes. The three visibility blocks are independent,
    ''' so a value matching none of "Входящие", "Исходящие" or "Внутренние" leaves the grids'
    ''' visibility as it was.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList1.SelectedIndexChanged
        ' nini is reset here and again at the end, so it is zero while the queries run and after
        ' binding, unless an exception ends the method early.
        Session("nini") = 0
        If DropDownList1.SelectedValue = "Входящие" Then
            GridView1.Visible = True
            GridView2.Visible = False
            GridView3.Visible = False
        End If
        If DropDownList1.SelectedValue = "Исходящие" Then
            GridView1.Visible = False
            GridView2.Visible = True
            GridView3.Visible = False
        End If
        If DropDownList1.SelectedValue = "Внутренние" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = True
        End If
        ' An empty sort expression, a descending direction and an empty serr become the starting
        ' state after every change of list, together with nini and pepe further down.
        Session("sese") = ""
        Session("dese") = SortDirection.Descending
        Session("serr") = ""
        ' After a change of list only Panel3 stays visible, and Panels 4 to 6 are hidden.
        Panel3.Visible = True
        Panel4.Visible = False
        Panel5.Visible = False
        Panel6.Visible = False
        Dim bas As Decimal
        Dim parentKey As String
        Dim cby As Boolean

        ' These are the defaults when login9 has no row for the user. parentKey keeps this text
        ' and is still passed as the key to the second query, cby = True selects the restricted
        ' queries, and baas stays 1 unless rekv supplies a value.
        parentKey = "не задан"
        cby = True
        bas = 1
        Session("baas") = bas
        ' A single connection serves all three lookups in turn. Each reader is closed before the
        ' next command executes, because an open reader blocks further commands on the same
        ' connection unless multiple active result sets are enabled.
        Dim sqlConnection1 As SqlClient.SqlConnection = New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
        Try

            Dim cmd As SqlClient.SqlCommand
            Dim reader As SqlClient.SqlDataReader

            ' Looks up the user stored in Session("usverr"). If several rows match, the loop below
            ' keeps the values of the last row read.
            cmd = New SqlCommand("SELECT parent, viv FROM login9 where text = @usverr;", sqlConnection1)
            ' The If operator turns a missing session value into an empty string, so the parameter
            ' always carries a string.
            cmd.Parameters.AddWithValue("@usverr", If(CStr(Session("usverr")), ""))
            sqlConnection1.Open()
            reader = cmd.ExecuteReader()

            If reader.HasRows Then
                ' Call Read before accessing data. 
                While reader.Read()
                    ' Console output goes to the server process, not to the page.
                    Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1))
                    ' aab receives the parent column and vivas the viv flag. GetString throws if
                    ' parent is NULL, and GetBoolean throws if viv is NULL.
                    Session("aab") = reader.GetString(0)
                    parentKey = reader.GetString(0)
                    cby = reader.GetBoolean(1)
                    Session("vivas") = reader.GetBoolean(1)
                End While

            Else

                Console.WriteLine("No rows found.")
            End If

            reader.Close()
            ' Finds the top-level row whose key equals the user's parent. Only rows with parent
            ' '0_' match, and their text goes to Session("aad"). With no match, aad keeps whatever
            ' value it had in session before.
            cmd = New SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", sqlConnection1)
            cmd.Parameters.AddWithValue("@key", parentKey)
            reader = cmd.ExecuteReader()

            If reader.HasRows Then
                ' Call Read before accessing data. 
                While reader.Read()
                    Console.WriteLine(reader.GetString(0) & vbTab & reader.GetString(1))
                    Session("aad") = reader.GetString(0)
                End While

            Else

                Console.WriteLine("No rows found.")
            End If

            reader.Close()
            ' Reads nn from rekv for the name selected in DropDownList2 and overwrites baas, which
            ' was set to 1 above. With no match baas stays 1, and as in the other loops the last
            ' matching row wins.
            cmd = New SqlCommand("SELECT nn FROM rekv where naim=@naim;", sqlConnection1)
            cmd.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)
            reader = cmd.ExecuteReader()

            If reader.HasRows Then
                ' Call Read before accessing data. 
                While reader.Read()
                    Console.WriteLine(reader.GetDecimal(0))
                    Session("baas") = reader.GetDecimal(0)
                End While

            Else

                Console.WriteLine("No rows found.")
            End If

            reader.Close()
            sqlConnection1.Close()
            ' Each of the four status filters sets all three data sources at once, so the hidden
            ' grids get matching commands too. A value matching none of the four leaves the data
            ' sources with the commands they already had.
            If DropDownList3.SelectedValue = "Все" Then
                ' cby comes from viv. False gives every row of organisation @bassa. True, which is
                ' also the default when the user has no row, adds the condition that @uusa or
                ' @adda appears in one of pop1 to pop5.
                If cby = False Then
                    ' nmm is nmestonah as an integer when it holds only digits, signs and spaces,
                    ' and 0 otherwise, because casting '' to INT yields 0. For example, '12' gives
                    ' 12, '12a' gives 0, and '1.5' passes ISNUMERIC but fails the LIKE test on
                    ' '.', so it also gives 0.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"
                Else
                    ' In the restricted form a row passes when any of the five pop columns equals
                    ' @uusa or @adda, which is ten comparisons in all. vx is ordered by nom and
                    ' the other two tables by nomis, highest number first.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                End If
            End If
            ' Not-executed rows are those whose completion column is an empty string: dsnk0 in vx,
            ' datisp0 in is and vnu. A NULL in that column matches neither this filter nor the
            ' executed one, since comparisons with NULL are never true.
            If DropDownList3.SelectedValue = "Не исполненные" Then
                If cby = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If
            End If
            ' Under-control rows are selected with ktr = 1 in vx and kon = 1 in is and vnu.
            If DropDownList3.SelectedValue = "На контроле" Then
                If cby = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If
            End If
            ' This mirrors the not-executed filter and takes the rows whose completion column is
            ' not empty.
            If DropDownList3.SelectedValue = "Исполненные" Then
                If cby = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If
            End If

        Finally

            ' Disposing also closes the connection if an exception left it open. With no Catch,
            ' the exception still propagates and the grids below are not rebound.
            If sqlConnection1 IsNot Nothing Then

                sqlConnection1.Dispose()

            End If

        End Try
        ' Binding comes after the commands are set so that each grid runs its new query. All three
        ' grids are bound, including the hidden ones, so switching visibility later shows data
        ' built from the same filter.
        GridView1.DataBind()
        GridView2.DataBind()
        GridView3.DataBind()
        ' jura0 records which list is now shown, and nini and pepe end the method at zero.
        Session("jura0") = DropDownList1.SelectedValue
        Session("nini") = 0

        Session("pepe") = 0

    End Sub
End Class
