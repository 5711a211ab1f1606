' When a value is picked in DropDownList2, the handler runs three lookups on one connection. It
' reads the current user's parent and viv values from login9, then the login9 row keyed by that
' parent, then the rekv number for the chosen value, and stores the results in session state. It
' then rewrites the SELECT text of SqlDataSource1, 2 and 3 (tables vx, is and vnu) from the
' DropDownList3 filter and the viv flag. Last, it rebinds GridView1, 2 and 3 so they query with
' the new text.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Text
Imports System.Net.Mail


Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The lookups must come before the filter branches, because the choice between the plain and
    ''' the pop1 to pop5 queries depends on ppass, which only the first lookup sets.
    ''' </summary>
    Protected Sub DropDownList2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList2.SelectedIndexChanged


        ' These four session values are reset on every selection change, whatever the lookups
        ' below find, and dese is set to SortDirection.Descending.
        Session("pepe") = 0
        Session("serr") = ""
        Session("sese") = ""
        Session("dese") = SortDirection.Descending

        Dim bas As Decimal
        Dim parentKey As String
        Dim ppass As Boolean

        parentKey = "не задан"
        ' ppass starts as True, so a user with no row in login9 gets the filtered listing.
        ' parentKey keeps its default, so the second lookup then searches for that literal key.
        ppass = 1
        bas = 1

        ' Session("baas") is preset to 1, so it stays 1 when no rekv row matches the chosen value;
        ' otherwise the rekv lookup below overwrites it.
        Session("baas") = bas
        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim command As New SqlCommand("SELECT parent, viv FROM login9 where text = @usverr;", con)
            command.Parameters.AddWithValue("@usverr", Convert.ToString(Session("usverr")))
            con.Open()
            Dim reader As SqlDataReader = command.ExecuteReader
            ' If several login9 rows match, each pass of the loop overwrites the values, so the
            ' last row read decides parentKey, ppass, aab and vivas.
            If reader.HasRows Then

                ' Call Read before accessing data.
                Do While reader.Read()
                    Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1))
                    Session("aab") = reader.GetString(0)
                    parentKey = reader.GetString(0)
                    ppass = reader.GetBoolean(1)
                    Session("vivas") = reader.GetBoolean(1)
                Loop

            Else
                Console.WriteLine("No rows found.")
            End If
            ' Each reader is closed before the next ExecuteReader on the same connection. By
            ' default a SqlConnection allows only one open reader, and a second one raises
            ' InvalidOperationException.
            reader.Close()


            ' The second lookup keeps only rows whose parent column is the literal '0_' and whose
            ' key equals the user's parent value.
            command = New SqlCommand("SELECT text, parent FROM login9 where [key] = @pop and parent = '0_' ;", con)
            command.Parameters.AddWithValue("@pop", parentKey)
            reader = command.ExecuteReader
            If reader.HasRows Then

                ' Call Read before accessing data.
                Do While reader.Read()
                    Console.WriteLine(reader.GetString(0) & vbTab & reader.GetString(1))
                    ' When no row matches, Session("aad") is not cleared and keeps any value set
                    ' earlier in the session, as aab and vivas do in the first lookup.
                    Session("aad") = reader.GetString(0)
                Loop

            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            ' The third lookup matches rekv.naim against the DropDownList2 value. GetDecimal
            ' requires nn to come back as a decimal SQL type, or the read throws
            ' InvalidCastException.
            command = New SqlCommand("SELECT nn FROM rekv where naim=@naim;", con)
            command.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)
            reader = command.ExecuteReader
            If reader.HasRows Then

                ' Call Read before accessing data.
                Do While reader.Read()
                    Console.WriteLine(reader.GetDecimal(0))
                    Session("baas") = reader.GetDecimal(0)
                Loop

            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            ' The connection is only needed for the lookups. The data sources run their SELECT
            ' text separately when the grids bind.
            con.Close()


            ' The four DropDownList3 checks are separate If blocks on exact text. Any other value
            ' leaves all three SelectCommand strings as they were before this handler ran.
            If DropDownList3.SelectedValue = "Все" Then
                ' In VB, False converts to 0 and True to -1, so this comparison holds only when
                ' viv was False. That branch filters by org alone.
                If ppass = 0 Then

                    ' nmm turns nmestonah into an int only when it is numeric and contains nothing
                    ' but digits, signs and spaces; otherwise it casts '' to INT, which SQL Server
                    ' makes 0. For example, '12' gives 12, '1.5' passes ISNUMERIC but fails the
                    ' LIKE test and gives 0, and 'abc' gives 0. vx orders by nom and casts dkk0,
                    ' while is and vnu order by nomis and cast dsk0.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"

                Else
                    ' The True branch also requires one of pop1 through pop5 to equal @uusa or
                    ' @adda. This handler assigns only the command text and sets no value for
                    ' @bassa, @uusa or @adda.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If

            End If
            If DropDownList3.SelectedValue = "Не исполненные" Then
                If ppass = 0 Then

                    ' This filter keeps rows whose dsnk0 (vx) or datisp0 (is, vnu) is an empty
                    ' string. A NULL there fails both the = '' and <> '' tests, so such a row
                    ' appears under neither this filter nor Исполненные.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If
            End If
            ' The flag column differs by table: vx uses ktr and the other two use kon. Only a
            ' value of exactly 1 passes.
            If DropDownList3.SelectedValue = "На контроле" Then
                If ppass = 0 Then

                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If

            End If
            ' This filter is the complement of the Не исполненные one on the same columns, keeping
            ' rows whose value is a non-empty string.
            If DropDownList3.SelectedValue = "Исполненные" Then
                If ppass = 0 Then

                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If

            End If
        End Using

        ' Binding here, after the commands are replaced, makes each grid query with the new SELECT
        ' text in this request.
        GridView1.DataBind()
        GridView2.DataBind()
        GridView3.DataBind()

        ' organ is set to "Yes" only after the grids have rebound, so an exception in the lookups
        ' or bindings leaves it unchanged.
        Session("organ") = "Yes"
        ' The chosen value is kept both in organisationName and in Session("orgaa"), so it is
        ' still available on later requests.
        organisationName = DropDownList2.SelectedValue

        Session("orgaa") = organisationName

    End Sub

End Class
