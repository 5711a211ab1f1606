' Filters three document grids by status and sends stored files to the browser as attachments. The
' status handler reads the current user's login9 row and its parent row, and looks up a number in
' rekv from DropDownList2. It then picks the SELECT text for SqlDataSource1 to SqlDataSource3 from
' the chosen status and the user's viv flag, and rebinds GridView1 to GridView3. The three
' SaveFile handlers share one flow: read the fstream setting from nast, then stream either a
' file_stream column found by name or the foto0 column directly, picked by the dopn value in
' Session("nfnf"). They differ only in the tables they read, and all share the session keys they
' write and the connection string from GetConnectionStringByName.
Imports System.Data.SqlClient
Imports System
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.UI

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs three lookups on one connection, then swaps the grid queries. The user and parent
    ''' lookups must run in this order because the second uses the parent key read by the first. The
    ''' rekv lookup does not depend on them. Session("filter") keeps the chosen status after the
    ''' grids are rebound.
    ''' </summary>
    Protected Sub DropDownList3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList3.SelectedIndexChanged

        Dim bas As Decimal
        Dim parentKey As String = "не задан"
        Dim bol As Boolean

        ' bol starts True, so a user with no login9 row gets the restricted query variant that
        ' matches the pop1 to pop5 columns.
        bol = True
        bas = 1

        ' Session("baas") is reset to 1 on every change. If rekv has no row for the DropDownList2
        ' value, it stays 1 instead of keeping the previous organisation number.
        Session("baas") = bas
        Session("serr") = ""

        Using conn As New SqlConnection(GetConnectionStringByName("DefaultConnection"))

            Dim cmd1 As New SqlCommand("SELECT parent, viv FROM login9 where text = @usverr;", conn)
            ' If several login9 rows share this text, the last one read wins. With none, parentKey
            ' keeps its default, which then becomes the key of the next lookup, and bol stays True.
            cmd1.Parameters.AddWithValue("@usverr", Convert.ToString(Session("usverr")))
            ' A single connection serves all three readers, so each reader must be closed before
            ' the next ExecuteReader on the same connection.
            conn.Open()

            Dim sqlread As SqlDataReader = cmd1.ExecuteReader()


            If sqlread.HasRows Then
                While sqlread.Read
                    ' GetString and GetBoolean throw on a NULL parent or viv value, so this loop
                    ' expects both columns to be filled.
                    Console.WriteLine(sqlread.GetString(0) & vbTab & sqlread.GetBoolean(1))
                    Session.Item("aab") = sqlread.GetString(0)
                    parentKey = sqlread.GetString(0)
                    bol = sqlread.GetBoolean(1)
                    ' Session("vivas") stores the same viv flag as bol, for use after this
                    ' request.
                    Session("vivas") = sqlread.GetBoolean(1)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If

            sqlread.Close()

            ' This lookup depends on parentKey from the first query. It finds the login9 row with
            ' parent '0_' whose key equals that parent, and its text goes to Session("aad").
            cmd1 = New SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", conn)
            cmd1.Parameters.AddWithValue("@key", parentKey)

            sqlread = cmd1.ExecuteReader()


            If sqlread.HasRows Then
                While sqlread.Read
                    Console.WriteLine(sqlread.GetString(0) + vbTab + sqlread.GetString(1))
                    ' Session("aad") is only written when a parent row is found. Otherwise it
                    ' keeps whatever value an earlier request left in the session.
                    Session.Item("aad") = sqlread.GetString(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If

            sqlread.Close()


            ' nn is read with GetDecimal, so the column must be a decimal or numeric type. If
            ' several rows match, the last one read sets Session("baas").
            cmd1 = New SqlCommand("SELECT nn FROM rekv where naim=@naim;", conn)
            cmd1.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)

            sqlread = cmd1.ExecuteReader()


            If sqlread.HasRows Then
                While sqlread.Read
                    Console.WriteLine(sqlread.GetDecimal(0))
                    Session.Item("baas") = sqlread.GetDecimal(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If

            sqlread.Close()
            ' The connection is closed before the SelectCommand strings are set, because each
            ' SqlDataSource opens its own connection when its grid binds.
            conn.Close()


            ' The four status values are compared as exact strings, and the four checks are
            ' independent. A value outside these four leaves every SelectCommand as it was. Every
            ' query here needs @bassa, and the restricted ones also need @uusa and @adda, defined
            ' as parameters on the data sources.
            If DropDownList3.SelectedValue = "Все" Then

                ' With viv False the query shows every row of the organisation. With True it keeps
                ' only rows where any of pop1 to pop5 equals @uusa or @adda.
                If bol = False Then
                    ' nmm turns nmestonah into an integer for sorting or display. A value passes
                    ' only if ISNUMERIC accepts it and it has nothing but digits, plus, minus and
                    ' spaces. For example '12' gives 12, while '1.5' contains a dot, becomes '',
                    ' and CAST('' AS INT) gives 0. vx exposes dkk from dkk0 and sorts by nom,
                    ' while is and vnu expose dsk from dsk0 and sort by nomis.
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If


            End If

            ' Unexecuted means an empty completion field: dsnk0 for vx, datisp0 for is and vnu. A
            ' NULL in that field does not equal '', so such rows are left out here.
            If DropDownList3.SelectedValue = "Не исполненные" Then
                If bol = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If

            End If

            ' The on-control filter uses ktr = 1 in vx but kon = 1 in is and vnu.
            If DropDownList3.SelectedValue = "На контроле" Then
                If bol = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If
            End If

            ' The executed filter is the opposite of the unexecuted one, using <> ''. Rows whose
            ' field is NULL fail both tests, so they show only under "Все".
            If DropDownList3.SelectedValue = "Исполненные" Then
                If bol = False Then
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
        ' Binding here runs the queries just assigned, each through its own data source
        ' connection.
        GridView1.DataBind()
        GridView2.DataBind()
        GridView3.DataBind()
        Session("filter") = DropDownList3.SelectedValue
    End Sub

    ''' <summary>
    ''' Returns Nothing when no connection string of that name is configured. A SqlConnection built
    ''' from Nothing then fails when it is opened, not here.
    ''' </summary>
    Private Shared Function GetConnectionStringByName(ByVal name As String) As String
        Dim returnValue As String = Nothing
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(name)
        If Not settings Is Nothing Then
            returnValue = settings.ConnectionString
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Sends one file for the dopn number in Session("nfnf"), reading from fotvx and, in
    ''' file-stream mode, from phvx. Session("nunu") is set to 1 before any database work, so it is
    ''' set even if no file is found.
    ''' </summary>
    Protected Sub SaveFileFSFile(sender As Object, e As EventArgs)
        Session("nunu") = 1
        Dim cmd As SqlCommand
        Dim bookmarkReader As SqlDataReader
        Dim fstream As Boolean

        Using conn As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

            ' If nast has several rows, the last one read decides the mode. With no rows, fstream
            ' stays False and the foto0 branch runs.
            cmd = New SqlClient.SqlCommand("SELECT fstream FROM nast;", conn)

            conn.Open()

            bookmarkReader = cmd.ExecuteReader
            If bookmarkReader.HasRows Then
                Do While bookmarkReader.Read()
                    Console.WriteLine(bookmarkReader.GetBoolean(0))
                    fstream = bookmarkReader.GetBoolean(0)
                Loop
            Else
                Console.WriteLine("No rows found.")
            End If
            bookmarkReader.Close()

            If fstream = True Then

                ' If(Session("nfnf"), 0) uses 0 when the session value is missing. Str puts a
                ' leading space before non-negative numbers, e.g. 5 becomes " 5", which SQL
                ' ignores.
                cmd = New SqlClient.SqlCommand("SELECT put FROM fotvx where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()
                ' If fotvx has no row for this dopn, cont keeps this initial value and the phvx
                ' lookup below searches by it.
                Dim cont As String = ""

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()
                        ' put holds the name that links a fotvx row to its phvx row. With several
                        ' rows, the last one read is used.
                        cont = bookmarkReader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()

                cmd = New SqlClient.SqlCommand("SELECT file_stream, name FROM phvx where name = @name;", conn)
                cmd.Parameters.AddWithValue("@name", cont)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        ' cont is overwritten with the stored name, which becomes the download
                        ' file name.
                        cont = bookmarkReader.GetString(1)

                        ' A NULL file_stream only logs to the console. No download is sent, and
                        ' the page then renders its normal response.
                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            ' Clear drops any page output already buffered, so that only the file
                            ' bytes follow the headers.
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            ' filename* with UTF-8 lets non-ASCII names, such as Cyrillic ones,
                            ' survive: Uri.EscapeDataString turns each such character into
                            ' percent-escaped UTF-8 bytes.
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' The whole column value is written in a single call, so the file is
                            ' held in memory in full.
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            ' Response.End stops the request by raising ThreadAbortException. The
                            ' loop never reaches a second row, the Using block still disposes the
                            ' connection, and the Close calls below are skipped.
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            Else

                ' In the non-file-stream mode, fotvx holds the bytes itself in foto0, and put is
                ' used directly as the file name.
                cmd = New SqlClient.SqlCommand("SELECT foto0, put FROM fotvx where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        ' put is read before the NULL test on foto0, so a NULL put throws even
                        ' when the file bytes are present.
                        Dim cont As String = bookmarkReader.GetString(1)

                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            End If
            ' Reached only when no file was sent, since a successful download ends the request at
            ' Response.End.
            conn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as SaveFileFSFile, but reads fotis and, in file-stream mode, phis for the dopn
    ''' value in Session("nfnf").
    ''' </summary>
    Protected Sub SaveFileFS1File(sender As Object, e As EventArgs)
        Session("nunu") = 1
        Dim cmd As SqlCommand
        Dim bookmarkReader As SqlDataReader
        Dim fstream As Boolean

        Using conn As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

            cmd = New SqlClient.SqlCommand("SELECT fstream FROM nast;", conn)

            conn.Open()

            ' The last nast row read picks the mode. With no rows, the foto0 branch from fotis
            ' runs.
            bookmarkReader = cmd.ExecuteReader
            If bookmarkReader.HasRows Then
                Do While bookmarkReader.Read()
                    Console.WriteLine(bookmarkReader.GetBoolean(0))
                    fstream = bookmarkReader.GetBoolean(0)
                Loop
            Else
                Console.WriteLine("No rows found.")
            End If
            bookmarkReader.Close()

            If fstream = True Then

                ' As in the fotvx handler, a missing Session("nfnf") falls back to 0, and Str adds
                ' a leading space to non-negative numbers.
                cmd = New SqlClient.SqlCommand("SELECT put FROM fotis where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()
                Dim cont As String = ""

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()
                        cont = bookmarkReader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()

                ' The name taken from fotis.put selects the phis row whose file_stream is sent.
                cmd = New SqlClient.SqlCommand("SELECT file_stream, name FROM phis where name = @name;", conn)
                cmd.Parameters.AddWithValue("@name", cont)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        cont = bookmarkReader.GetString(1)

                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            ' Ending the response here stops the request, so at most one file is
                            ' sent per call.
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            Else

                ' Without file-stream mode, fotis.put names the download and foto0 supplies its
                ' bytes.
                cmd = New SqlClient.SqlCommand("SELECT foto0, put FROM fotis where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        Dim cont As String = bookmarkReader.GetString(1)

                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            End If
            conn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as the other two download handlers, but reads fotvnu and, in file-stream mode,
    ''' phvn.
    ''' </summary>
    Protected Sub SaveFileFS2File(sender As Object, e As EventArgs)
        Session("nunu") = 1
        Dim cmd As SqlCommand
        Dim bookmarkReader As SqlDataReader
        Dim fstream As Boolean

        Using conn As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

            cmd = New SqlClient.SqlCommand("SELECT fstream FROM nast;", conn)

            conn.Open()

            bookmarkReader = cmd.ExecuteReader
            If bookmarkReader.HasRows Then
                Do While bookmarkReader.Read()
                    Console.WriteLine(bookmarkReader.GetBoolean(0))
                    fstream = bookmarkReader.GetBoolean(0)
                Loop
            Else
                Console.WriteLine("No rows found.")
            End If
            bookmarkReader.Close()

            If fstream = True Then

                ' dopn comes from Session("nfnf"), or 0 when that value is missing.
                cmd = New SqlClient.SqlCommand("SELECT put FROM fotvnu where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()
                Dim cont As String = ""

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()
                        cont = bookmarkReader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()

                ' Note that the file-stream table here is phvn, paired with fotvnu.
                cmd = New SqlClient.SqlCommand("SELECT file_stream, name FROM phvn where name = @name;", conn)
                cmd.Parameters.AddWithValue("@name", cont)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        cont = bookmarkReader.GetString(1)

                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            ' Response.End ends the request after the first non-NULL file is
                            ' written.
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            Else

                ' Without file-stream mode, fotvnu.put names the download and foto0 supplies its
                ' bytes.
                cmd = New SqlClient.SqlCommand("SELECT foto0, put FROM fotvnu where dopn = " & Str(If(Session("nfnf"), 0)) & ";", conn)

                bookmarkReader = cmd.ExecuteReader()

                If bookmarkReader.HasRows() Then
                    While bookmarkReader.Read()

                        Dim cont As String = bookmarkReader.GetString(1)

                        If bookmarkReader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", cont)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(cont))
                            Response.Charset = ""

                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(bookmarkReader.GetSqlBinary(0))
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                bookmarkReader.Close()
            End If
            conn.Close()
        End Using
    End Sub


End Class
