' Serves stored files from a SQL Server database to the browser as downloads, with one event-style
' handler per kind of attachment. Each handler first reads the fstream flag from nast to choose
' between two storage layouts. When the flag is True, it reads a file name from a record table
' keyed by a session value, then fetches the bytes from the file_stream column of a separate file
' table matched by that name. When it is False, it reads the bytes from a foto0 column, either in
' the same record row or, in the last two handlers, in a parallel file table keyed the same way.
' Sending a file clears the response, writes the headers and bytes, and ends the request.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class _Default
    Inherits Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Sends the attachment for the record whose nono equals Session("nfnfp"), taking names from
    ''' vxpril and bytes from prilvx when the flag is set or from vxpril.foto0 when it is clear. If
    ''' no row with data is found, it returns normally after writing only console text, so the page
    ''' then renders as usual.
    ''' </summary>
    Protected Sub SaveFileFS3File(sender As Object, e As EventArgs)

        ' Set before any database work, so it holds 1 even when no file is found or a query
        ' throws.
        Session("nunu") = 1

        ' The Using block disposes the connection even when Response.End below aborts the request
        ' from inside a read loop.
        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            ' nast is read as a settings table, and column 0 must be a non-null bit because
            ' GetBoolean throws on NULL.
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            ' With several rows, the last one read decides the flag. With none, fstream keeps its
            ' default False and the direct-column branch runs.
            If reader.HasRows Then
                While reader.Read()
                    ' Console output goes to the server process, not the response, so the user
                    ' sees none of these messages.
                    Console.WriteLine(reader.GetBoolean(0))
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            ' Closing is required before the next ExecuteReader on this connection, because a
            ' SqlConnection allows one open reader at a time unless multiple active result sets
            ' are enabled in the connection string.
            reader.Close()

            ' True selects the two-step lookup: a name from the record table, then bytes from a
            ' separate file table matched by that name. False reads the bytes directly from the
            ' record row.
            If fstream = True Then
                cmd = New SqlCommand("SELECT pdf" &
       " FROM vxpril" &
       " where" &
               " nono = @nono;",
               con)
                ' If the session key was never set, Session returns Nothing and the If operator
                ' substitutes 0, so the query looks for nono = 0 instead of failing. AddWithValue
                ' infers the parameter type from the boxed session value.
                cmd.Parameters.AddWithValue("@nono", If(Session("nfnfp"), 0))
                reader = cmd.ExecuteReader()
                ' Starts empty so the name lookup below still has a value when vxpril has no
                ' matching row. In that case prilvx is searched for an empty name.
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        ' If several rows match, the pdf value of the last one is kept.
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                ' Column 0 carries the bytes and column 1 the name used for the download header.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM prilvx" &
       " where" &
               " name = @name;",
               con)
                ' For example, if vxpril.pdf holds "report.pdf", only prilvx rows whose name
                ' equals "report.pdf" are read.
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        ' t2 is overwritten with the name as the file table stores it, and the
                        ' header uses that value.
                        t2 = reader.GetString(1)
                        ' A row whose data column is NULL is skipped with a console note, and the
                        ' loop moves on to the next matching row. Nothing is sent only when every
                        ' matching row is NULL.
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            ' Discards any page output already buffered, so the response body
                            ' holds only the file bytes.
                            Response.Clear()
                            Response.Buffer = True
                            ' A generic binary type makes the browser save the file instead of
                            ' trying to display it.
                            Response.ContentType = "application/octet-stream"
                            ' The filename* form with UTF-8 and percent-encoding keeps non-ASCII
                            ' names intact in the header. For example, "a b.pdf" is sent as
                            ' "a%20b.pdf".
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            ' An empty charset keeps ASP.NET from appending a charset to the
                            ' Content-Type of a binary body.
                            Response.Charset = ""
                            ' Marks the download as not cacheable by browsers or proxies.
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' The explicit conversion from SqlBinary yields its byte array, which
                            ' is written in one piece, so the whole file is held in memory.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Response.End flushes the buffer and aborts the rest of the request,
                            ' so no later row is read and the Close calls below are not reached.
                            ' The Using block still releases the connection.
                            Response.End()

                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' With the flag clear, one query returns both the bytes (foto0) and the download
                ' name (pdf) from the same row.
                cmd = New SqlCommand("SELECT foto0, pdf" &
       " FROM vxpril" &
       " where" &
               " nono = @nono;",
               con)
                cmd.Parameters.AddWithValue("@nono", If(Session("nfnfp"), 0))
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        ' The name is read before the NULL check so the console note for a missing
                        ' foto0 can mention it.
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            Response.End()

                        End If

                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If


                reader.Close()
            End If
            ' Reached only when no file was sent, since Response.End aborts the request before
            ' this point otherwise.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Follows the same flow as SaveFileFS3File, but against vnpril for names and prilvn for stored
    ''' bytes, keyed by the same Session("nfnfp") value.
    ''' </summary>
    Protected Sub SaveFileFS4File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' The last row of nast decides the flag, and an empty nast leaves it False.
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            ' True reads the name from vnpril.pdf and the bytes from prilvn.file_stream. False
            ' reads both from one vnpril row.
            If fstream = True Then

                cmd = New SqlCommand("SELECT pdf" &
       " FROM vnpril" &
       " where" &
               " nono = @nono;",
               con)
                cmd.Parameters.AddWithValue("@nono", If(Session("nfnfp"), 0))
                reader = cmd.ExecuteReader()
                ' With no vnpril row for the key, the name stays empty and prilvn is searched for
                ' an empty name.
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()

                ' Column 1 supplies the name written into the header and column 0 the bytes.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM prilvn" &
       " where" &
               " name = @name;",
               con)
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' The whole blob is converted to a byte array and written in one call.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Ends the request after the first non-NULL row, so later matches are
                            ' never sent.
                            Response.End()

                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' foto0 holds the bytes and pdf the name, so a NULL foto0 leaves that row unsent
                ' while the loop continues.
                cmd = New SqlCommand("SELECT foto0, pdf" &
       " FROM vnpril" &
       " where" &
               " nono = @nono;",
               con)
                cmd.Parameters.AddWithValue("@nono", If(Session("nfnfp"), 0))
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            Response.End()

                        End If

                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If


                reader.Close()
            End If
            ' Runs only if every path above finished without sending a file.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Sends an attachment keyed by Session("nfnfg") matched against dopn in avxof. The name comes
    ''' from foto1, and the bytes come from doks.file_stream when the flag is set or from
    ''' avxof.foto0 when it is clear.
    ''' </summary>
    Protected Sub SaveFileFS5File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' Same flag rule as the other handlers: the last row wins, and no rows means
                    ' False.
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            If fstream = True Then
                cmd = New SqlCommand("SELECT foto1" &
       " FROM avxof" &
       " where" &
               " dopn = @dopn;",
               con)
                ' A missing session key falls back to 0, so dopn = 0 is queried.
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        ' foto1 holds a name here, not image bytes, and serves as the key into
                        ' doks.
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                ' doks is the file table for this handler, and the next two handlers read from it
                ' by name too.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM doks" &
       " where" &
               " name = @name;",
               con)
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        ' The header name comes from doks.name rather than from the avxof value
                        ' used to find it.
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Aborts the request once the file is written, so remaining doks rows
                            ' with the same name are ignored.
                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' foto1 is column 1 and is read as the name before column 0 is checked for NULL.
                cmd = New SqlCommand("SELECT foto0, foto1" &
       " FROM avxof" &
       " where" &
               " dopn = @dopn;",
               con)
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' foto0 is converted from SqlBinary to bytes and written as the whole
                            ' response body.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            Response.End()

                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If


                reader.Close()
            End If
            ' Reached only when no file was written.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Works like SaveFileFS5File but with aisof as the record table, still keyed by
    ''' Session("nfnfg") against dopn and still resolving names into doks when the flag is set.
    ''' </summary>
    Protected Sub SaveFileFS6File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' The flag from nast decides which layout the lookups below assume.
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            If fstream = True Then
                ' Reads the stored name from aisof.foto1. If several rows match, the last one is
                ' used.
                cmd = New SqlCommand("SELECT foto1" &
       " FROM aisof" &
       " where" &
               " dopn = @dopn;",
               con)
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                ' The name from aisof selects the doks row whose file_stream is sent.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM doks" &
       " where" &
               " name = @name;",
               con)
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            ' A NULL file_stream row is reported only on the console, and the loop
                            ' continues.
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Ends the request after the first usable row.
                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' With the flag clear, the bytes are in aisof.foto0 and the name in aisof.foto1 of
                ' the same row.
                cmd = New SqlCommand("SELECT foto0, foto1" &
       " FROM aisof" &
       " where" &
               " dopn = @dopn;",
               con)
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Stops processing once a file has been written, so later aisof rows
                            ' for the same dopn are not sent.
                            Response.End()

                        End If

                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If


                reader.Close()
            End If
            ' Only reached when nothing was sent.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Same flow as SaveFileFS5File but with avnof as the record table, keyed by Session("nfnfg")
    ''' against dopn, with doks holding the stored bytes when the flag is set.
    ''' </summary>
    Protected Sub SaveFileFS7File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' An empty nast leaves the flag False, which sends the request down the
                    ' avnof.foto0 path.
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            If fstream = True Then
                cmd = New SqlCommand("SELECT foto1" &
       " FROM avnof" &
       " where" &
               " dopn = @dopn;",
               con)
                ' A null session value becomes 0 through the If operator, so the lookup still
                ' runs.
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        ' The last matching avnof row supplies the name used to search doks.
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM doks" &
       " where" &
               " name = @name;",
               con)
                ' Looks up doks by the exact name taken from avnof.foto1.
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' Writes the blob bytes after the headers; Response.End then flushes
                            ' them.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            Response.End()

                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' Reads bytes and name together from avnof, so no second table is involved on this
                ' path.
                cmd = New SqlCommand("SELECT foto0, foto1" &
       " FROM avnof" &
       " where" &
               " dopn = @dopn;",
               con)
                cmd.Parameters.AddWithValue("@dopn", If(Session("nfnfg"), 0))
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' The entire foto0 value becomes the response body.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Aborts the request, so the Close calls below run only when nothing
                            ' was sent.
                            Response.End()


                        End If

                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If


                reader.Close()
            End If
            ' Only reached when no file was written.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Sends an attachment keyed by Session("nini") against vx.nom, with the name in vx.foto2. When
    ''' the flag is set, the bytes come from prfile.file_stream matched by that name. When it is
    ''' clear, they come from filevx.foto0 matched by the same nom key.
    ''' </summary>
    Protected Sub SaveFileFS9File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' As elsewhere, the last nast row decides, and no rows means False.
                    fstream = reader.GetBoolean(0)

                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            If fstream = True Then
                cmd = New SqlCommand("SELECT foto2" &
       " FROM vx" &
       " where" &
               " nom = @nom;",
               con)
                ' Uses a different session key from the earlier handlers, and falls back to 0 when
                ' it is unset.
                cmd.Parameters.AddWithValue("@nom", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                ' prfile is the file table searched by name for this handler.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM prfile" &
       " where" &
               " name = @name;",
               con)
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            ' The bytes from prfile.file_stream are written as the response body.
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' Unlike the earlier handlers, the clear-flag path needs two queries, because the
                ' bytes live in filevx while the name stays in vx.
                cmd = New SqlCommand("SELECT foto2" &
       " FROM vx" &
       " where" &
               " nom = @nom;",
               con)
                cmd.Parameters.AddWithValue("@nom", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                ' t3 keeps the name from vx, because the next reader returns only the bytes
                ' column.
                Dim t3 As String
                t3 = ""
                If reader.HasRows Then
                    While reader.Read()
                        t3 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()

                ' Matched by nom rather than by name. If filevx has several rows for one nom, the
                ' first non-NULL one is sent.
                cmd = New SqlCommand("SELECT foto0" &
       " FROM filevx" &
       " where" &
               " nom = @nom;",
               con)
                cmd.Parameters.AddWithValue("@nom", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t3)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            ' If vx had no row for the key, t3 is still empty and the file is sent
                            ' with an empty filename.
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t3))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Ends the request once the filevx bytes are written.
                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()

            End If
            ' Reached only when neither path sent a file.
            con.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Mirrors SaveFileFS9File with [is] as the record table, prfile1 as the name-matched file
    ''' table and fileis as the table keyed by nomis, all driven by Session("nini").
    ''' </summary>
    Protected Sub SaveFileFS10File(sender As Object, e As EventArgs)

        Session("nunu") = 1

        Using con As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd As SqlCommand
            Dim t2 As String
            Dim fstream As Boolean
            cmd = New SqlCommand("SELECT fstream FROM nast;", con)

            con.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    Console.WriteLine(reader.GetBoolean(0))
                    ' The flag picks between the prfile1 path and the fileis path below.
                    fstream = reader.GetBoolean(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader.Close()

            If fstream = True Then

                ' The brackets are required because IS is a reserved word in T-SQL and cannot be
                ' used bare as a table name.
                cmd = New SqlCommand("SELECT foto2" &
       " FROM [is]" &
       " where" &
               " nomis = @nomis;",
               con)
                ' A missing Session("nini") becomes 0, so nomis = 0 is queried.
                cmd.Parameters.AddWithValue("@nomis", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                t2 = ""
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()


                ' prfile1 rows are matched by the exact name read from [is].foto2.
                cmd = New SqlCommand("SELECT file_stream, name" &
       " FROM prfile1" &
       " where" &
               " name = @name;",
               con)
                cmd.Parameters.AddWithValue("@name", t2)
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        t2 = reader.GetString(1)
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t2)
                        Else
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t2))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Ends the request after the first non-NULL file_stream.
                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()
            Else
                ' The name still comes from [is].foto2. The bytes are read from fileis in a second
                ' query with the same key.
                cmd = New SqlCommand("SELECT foto2" &
       " FROM [is]" &
       " where" &
               " nomis = @nomis;",
               con)
                cmd.Parameters.AddWithValue("@nomis", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                Dim t3 As String
                t3 = ""
                If reader.HasRows Then
                    While reader.Read()
                        ' With several [is] rows, the last one's name is kept for the header.
                        t3 = reader.GetString(0)
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()

                ' fileis is matched by nomis, not by name, so the name in t3 and the bytes come
                ' from separate rows that share the key.
                cmd = New SqlCommand("SELECT foto0" &
       " FROM fileis" &
       " where" &
               " nomis = @nomis;",
               con)
                cmd.Parameters.AddWithValue("@nomis", If(Session("nini"), 0))
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        If reader.IsDBNull(0) Then
                            Console.WriteLine("{0} is unavailable.", t3)
                        Else
                            ' Copy the file from the database
                            Response.Clear()
                            Response.Buffer = True
                            Response.ContentType = "application/octet-stream"
                            ' t3, not a column of fileis, supplies the download name.
                            Response.AddHeader("content-disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(t3))
                            Response.Charset = ""
                            Response.Cache.SetCacheability(HttpCacheability.NoCache)
                            Response.BinaryWrite(CType(reader.GetSqlBinary(0), Byte()))

                            ' Aborts the request, so no further fileis rows are read.
                            Response.End()


                        End If
                    End While
                Else
                    Console.WriteLine("No records returned.")
                End If
                reader.Close()

            End If

            ' Only reached when no file was sent.
            con.Close()
        End Using

    End Sub

End Class
