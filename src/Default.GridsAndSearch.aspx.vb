' Serves a page's file download, grid row behaviour and text search over three record tables. The
' download handler reads a flag from nast to choose where the bytes live: prfile2, keyed by a
' stored file name, or filevnu, keyed by record number. Either way the record number comes from
' Session("nini") and the name from vnu.foto2. Row-bound handlers turn grid data rows into links
' back to Default.aspx, and the main grid also shades the row matching Session("nini"). Paging,
' sorting and search handlers only record state in session keys or swap the SELECT text of
' SqlDataSource1..3, so rows are fetched when those sources bind.
Imports System.Data
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO

Partial Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Streams a stored file for the record in Session("nini") as a download. When the nast flag is
    ''' true, the vnu.foto2 value is used as a name to find bytes in prfile2. When the flag is false
    ''' or nast has no rows, bytes come from filevnu.foto0 by the same record number, and foto2 only
    ''' names the download. If nothing is found, only console messages are written and the postback
    ''' carries on normally.
    ''' </summary>
    Protected Sub SaveFileFS11File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using connection As New SqlConnection(GetConnectionStringByName("DefaultConnection"))

            Dim command As SqlCommand

            Dim reader As SqlDataReader

            ' Starts False, so an empty nast table selects the filevnu branch; with several rows,
            ' the last row read wins.
            Dim fstream As Boolean

            command = New SqlCommand("SELECT fstream FROM nast;", connection)
            connection.Open()

            reader = command.ExecuteReader()

            If reader.HasRows Then
                ' Call Read before accessing data.
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    fstream = reader.GetBoolean(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            ' Closes the reader before the next ExecuteReader on the same connection, since
            ' SqlClient refuses a second open reader on one connection unless multiple active
            ' result sets are enabled.
            reader.Close()

            If fstream Then

                ' Str gives a non-negative number a leading space (7 becomes " 7"), which SQL
                ' ignores. When Session("nini") is Nothing, If substitutes 0, so the query looks
                ' for nomis = 0.
                command = New SqlCommand("SELECT foto2 FROM vnu where nomis = " & Str(If(Session("nini"), 0)) & ";", connection)
                Dim readre As SqlDataReader

                readre = command.ExecuteReader()
                Dim nom As String
                ' Stays empty when vnu has no matching row, and the prfile2 lookup below then
                ' searches for name = ''.
                nom = ""
                If readre.HasRows Then
                    ' Call Read before accessing data.
                    While readre.Read()
                        nom = readre.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                readre.Close()

                command = New SqlCommand("SELECT file_stream, name FROM prfile2 where name = @name;", connection)
                command.Parameters.AddWithValue("@name", nom)
                reader = command.ExecuteReader()

                If reader.HasRows Then
                    ' Call Read before accessing data.
                    While reader.Read()
                        ' Replaces the vnu value with the name stored in prfile2, and that name is
                        ' what the download header carries.
                        nom = reader.GetString(1)

                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", nom)
                        Else
                            ' Clears anything already buffered so the response holds only the file
                            ' bytes.
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            ' filename* carries the name percent-encoded as UTF-8 by
                            ' EscapeDataString, so spaces and non-Latin letters survive; "a b.pdf"
                            ' is sent as a%20b.pdf.
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(nom))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(reader.GetSqlBinary(0))
                            ' Response.End stops the request here, so only the first non-null row
                            ' is sent and the later statements, reader.Close included, are
                            ' skipped; the Using block still disposes the connection as execution
                            ' unwinds.
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If

                reader.Close()

            Else

                ' Same lookup as in the other branch, but here foto2 serves only as the download
                ' name, not as a key.
                command = New SqlCommand("SELECT foto2 FROM vnu where nomis = " & Str(If(Session("nini"), 0)) & ";", connection)

                Dim reader3 As SqlDataReader

                reader3 = command.ExecuteReader()
                Dim nom As String
                nom = ""
                If reader3.HasRows Then
                    ' Call Read before accessing data.
                    While reader3.Read()
                        nom = reader3.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader3.Close()

                ' Bytes come from filevnu by record number regardless of foto2; if vnu had no row,
                ' the header gets an empty file name.
                command = New SqlCommand("SELECT foto0 FROM filevnu where nomis = " & Str(If(Session("nini"), 0)) & ";", connection)

                reader = command.ExecuteReader()

                If reader.HasRows Then
                    ' Call Read before accessing data.
                    While reader.Read()
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", nom)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(nom))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(reader.GetSqlBinary(0))
                            Response.End()
                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If

                reader.Close()

            End If
            ' Reached only when no file was sent, because a sent file ends the request earlier.
            connection.Close()


        End Using

    End Sub
    ''' <summary>
    ''' Shades the currently selected record and makes each data row clickable. currentRecord stays
    ''' "0" unless Session("nini") is greater than 0, so with no selection only a row whose first
    ''' cell reads 0 is shaded.
    ''' </summary>
    Protected Sub GridView_RowDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim currentRecord As String
        currentRecord = "0"
        If Session("nini") > 0 Then
            ' Trim removes the space Str adds: 42 becomes " 42" and then "42", matching the cell
            ' text.
            currentRecord = Trim(Str(Session("nini")))
        End If

        ' Runs for every row type, header included, and needs at least five cells, otherwise
        ' Cells(4) throws.
        If Trim(e.Row.Cells(0).Text) = currentRecord Then
            e.Row.Cells(0).BackColor = Color.LightGray
            e.Row.Cells(1).BackColor = Color.LightGray
            e.Row.Cells(2).BackColor = Color.LightGray
            e.Row.Cells(3).BackColor = Color.LightGray
            e.Row.Cells(4).BackColor = Color.LightGray

        End If

        ' Comparing the enum name leaves header, footer and pager rows without hover or click
        ' handlers.
        If (e.Row.RowType.ToString() = "DataRow") Then


            Dim cur As String = e.Row.Cells(0).Text
            e.Row.Attributes("onMouseOver") = "this.bgColor='wheat';"
            e.Row.Attributes("onMouseLeave") = "this.bgColor='#efeeef';"
            e.Row.Attributes("style") = "CURSOR: hand;"

            ' The first cell's text goes into the URL under key id; the F, P and G handlers differ
            ' only in using if, ip and ig.
            e.Row.Attributes("onClick") = "window.location.href='Default.aspx?id=" & cur & "';"

        End If

    End Sub

    ''' <summary>
    ''' Same hover and click behaviour as the main grid without selection shading; clicks navigate
    ''' with ?if=.
    ''' </summary>
    Protected Sub GridView_RowDataBoundF(sender As Object, e As GridViewRowEventArgs)

        If (e.Row.RowType.ToString() = "DataRow") Then


            Dim cur As String = e.Row.Cells(0).Text
            e.Row.Attributes("onMouseOver") = "this.bgColor='wheat';"
            e.Row.Attributes("onMouseLeave") = "this.bgColor='#efeeef';"
            e.Row.Attributes("style") = "CURSOR: hand;"

            e.Row.Attributes("onClick") = "window.location.href='Default.aspx?if=" & cur & "';"

        End If

    End Sub

    ''' <summary>
    ''' Same as the F handler, navigating with ?ip=.
    ''' </summary>
    Protected Sub GridView_RowDataBoundP(sender As Object, e As GridViewRowEventArgs)

        If (e.Row.RowType.ToString() = "DataRow") Then


            Dim cur As String = e.Row.Cells(0).Text
            e.Row.Attributes("onMouseOver") = "this.bgColor='wheat';"
            e.Row.Attributes("onMouseLeave") = "this.bgColor='#efeeef';"
            e.Row.Attributes("style") = "CURSOR: hand;"

            e.Row.Attributes("onClick") = "window.location.href='Default.aspx?ip=" & cur & "';"

        End If

    End Sub

    ''' <summary>
    ''' Same as the F handler, navigating with ?ig=.
    ''' </summary>
    Protected Sub GridView_RowDataBoundG(sender As Object, e As GridViewRowEventArgs)

        If (e.Row.RowType.ToString() = "DataRow") Then


            Dim cur As String = e.Row.Cells(0).Text
            e.Row.Attributes("onMouseOver") = "this.bgColor='wheat';"
            e.Row.Attributes("onMouseLeave") = "this.bgColor='#efeeef';"
            e.Row.Attributes("style") = "CURSOR: hand;"

            e.Row.Attributes("onClick") = "window.location.href='Default.aspx?ig=" & cur & "';"

        End If

    End Sub

    ''' <summary>
    ''' Leaves the rows of its grid with no hover or click behaviour.
    ''' </summary>
    Protected Sub GridView_RowDataBoundO(sender As Object, e As GridViewRowEventArgs)

    End Sub
    ''' <summary>
    ''' Records the requested page as a 1-based string: NewPageIndex 0 is stored as "1".
    ''' </summary>
    Public Sub DtGridView_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        Dim newPage As Integer = (e.NewPageIndex + 1)
        Session("pepe") = newPage.ToString

    End Sub

    ''' <summary>
    ''' Stores the chosen sort column and direction in session; the direction is kept as the
    ''' SortDirection enum value, not as text.
    ''' </summary>
    Public Sub DtGridView_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        Session("sese") = e.SortExpression
        Session("dese") = e.SortDirection
    End Sub

    ''' <summary>
    ''' Cleans the search box text, keeps it in Session("serr") and swaps in search queries for the
    ''' three data sources.
    ''' </summary>
    Protected Sub SearchBase(sender As Object, e As EventArgs) Handles Button22.Click
        ' Removals run in order, each on the result of the one before, so a piece can appear after
        ' an earlier removal: "-'-" loses its quote first, and the resulting "--" is removed,
        ' leaving an empty string. "O'Brien 10%" becomes "OBrien 10".
        searchtext = Trim(TextBox1.Text)
        searchtext = Replace(searchtext, "'", "")
        searchtext = Replace(searchtext, "»", "")
        searchtext = Replace(searchtext, "«", "")
        searchtext = Replace(searchtext, "--", "")
        searchtext = Replace(searchtext, "%", "")
        searchtext = Replace(searchtext, "*", "")
        searchtext = Replace(searchtext, " from", "")
        searchtext = Replace(searchtext, " FROM", "")
        searchtext = Replace(searchtext, "select ", "")
        searchtext = Replace(searchtext, "SELECT ", "")

        searchtext = Replace(searchtext, "update ", "")
        searchtext = Replace(searchtext, "UPDATE ", "")

        searchtext = Replace(searchtext, "drop ", "")
        searchtext = Replace(searchtext, "DROP ", "")
        ' The query parameters @bassa, @serch, @uusa and @adda are not assigned in this method.
        Session("serr") = searchtext
        ' ownDocumentsOnly is a page field, and page fields start as False on every request. False
        ' returns all records of the organisation. True keeps only rows where one of pop1..pop5
        ' equals @uusa or @adda.
        If ownDocumentsOnly = False Then

            ' Searches vx within one organisation, newest first by nom. nmm turns nmestonah into a
            ' number only when it holds just digits, signs and spaces: "12" gives 12, while "1.5"
            ' or "abc" fall to '' and CAST('' AS INT) gives 0. Each LIKE is a substring match, so
            ' an empty search text matches any non-null value, and a row is dropped only when
            ' every searched column is null or lacks the text.
            SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah]LIKE '%'+@serch+'%' or [datt0]LIKE '%'+@serch+'%' or [nosit]LIKE '%'+@serch+'%' or [tip]LIKE '%'+@serch+'%' or [otpr]LIKE '%'+@serch+'%' or [datish0]LIKE '%'+@serch+'%' or [pol]LIKE '%'+@serch+'%' or [tema]LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin]LIKE '%'+@serch+'%' or [nashdat0]LIKE '%'+@serch+'%' or [dsnk0]LIKE '%'+@serch+'%' or [mestonah]LIKE '%'+@serch+'%' or [dop1]LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') ORDER BY nom DESC"
            ' Same pattern for table is over its own column set, newest first by nomis.
            SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') ORDER BY nomis DESC"
            ' Same pattern for vnu over its own column set, newest first by nomis.
            SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') ORDER BY nomis DESC"

        Else

            ' The pop condition is joined with AND to the search condition, so a row must match
            ' the text and belong to @uusa or @adda.
            SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
            SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
            SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

        End If

    End Sub
End Class
