' Prepares the document registry page on each load. For a session whose identy is "Yes", one
' shared connection reads login9, login10 and rekv. These reads settle the user's parent text, the
' ownDocumentsOnly mode, the categories offered and the organization number kept in
' Session("baas"). A link ending in id=, if=, ip= or ig= has its number checked and stored in the
' session, then the page redirects to the bare Default.aspx. The next load of that page shows the
' record's details or file buttons from the session. Last, it sets the SELECT commands of three
' data sources from the status filter or search text, and binds the grid of the chosen category.
Imports System.Data.SqlClient
Imports System.Web.UI

Partial Public Class _Default
    Inherits Page

    ''' <summary>
    ''' Runs on every request, both first loads and postbacks. Most state passes between requests
    ''' through Session keys. nini holds the record number to show. nfnf, nfnfp and nfnfg hold file
    ''' row numbers. baas, aad and orgaa hold the organization and user context. Any branch that
    ''' calls Response.Redirect ends the request at that call, so the sort and grid code at the end
    ''' runs only on requests that do not redirect.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' con, con1 and con2 receive rekv.pre1 to pre3, and str0, str1 and str2 receive pos1 to
        ' pos3; despite its name, con is a String and not a connection. All six start empty. When
        ' no rekv row matches, or the user is not logged in, the sort choice at the end of the
        ' method therefore sees blanks and uses nmm for all three grids.
        Dim con, str0, con1, str1, con2, str2 As String
        Dim storedOrganisation As String
        ' These Decimal locals start at 0. Each one holds the owning record number found by one
        ' link type's first lookup. fotvxRecord, fotisRecord and fotvnuRecord serve if= links,
        ' vxprilRecord and vnprilRecord serve ip= links, and avxofRecord, aisofRecord and
        ' avnofRecord serve ig= links. Only one of them is set on a given request, because varr3
        ' names a single key.
        Dim fotvxRecord As Decimal
        Dim fotisRecord As Decimal
        Dim fotvnuRecord, aisofRecord As Decimal
        Dim vxprilRecord, avxofRecord As Decimal
        Dim vnprilRecord, avnofRecord As Decimal
        con = ""
        con1 = ""
        con2 = ""
        str0 = ""
        str1 = ""
        str2 = ""
        ' parentKey starts as a placeholder text, so the second login9 query still has a value to
        ' bind when the user has no login9 row. That query then matches only a row whose key
        ' equals the placeholder.
        Dim parentKey As String
        ' nis mirrors Session("baas") through the method and is read only once, when baas is first
        ' written below. It starts at 1, so a request whose rekv lookups all find nothing leaves
        ' baas at 1. A fallback read of an empty rekv table sets both nis and baas to 0.
        Dim nis As Decimal
        parentKey = "не задан"
        ' ownDocumentsOnly starts as True, so a user without a login9 row gets the restricted lists
        ' and the per-record checks.
        ownDocumentsOnly = True
        nis = 1
        Dim rightsSet As Decimal
        rightsSet = 0
        ' prva1 to prva3 are Booleans, and the 0 assigned here converts to False. The later tests
        ' such as prva1 = 0 are true exactly when the flag is False. Each flag stays False when
        ' login10 has no row for its category text, and in that case the category's item is
        ' removed from DropDownList1.
        Dim prva1, prva2, prva3 As Boolean
        prva1 = 0
        prva2 = 0
        prva3 = 0
        vers.Text = "Регистрация документов организации 4.3 версия MS SQL (Web клиент)"
        ' baas is written before the login check, so an anonymous request also sets it to 1.
        Session("baas") = nis
        ' Every database read in this method runs inside this branch. A Session("identy") that was
        ' never set does not equal "Yes" under Visual Basic's late-bound comparison, so a new
        ' session takes the else branch and shows the logged-out panels.
        If Session("identy") = "Yes" Then
            Page.Title = "Пользователь " + Session("usverr")
            Session("uus") = Session("usverr")
            ' Panel2 holds the working page, and Panel1 and Panel10 hold the logged-out view. The
            ' else branch at the end sets the opposite visibility, so every request ends with
            ' exactly one of the two views shown.
            Panel1.Visible = False
            Panel10.Visible = False
            Panel2.Visible = True

            ' One connection, con15, serves every setup query from the login9 read through the two
            ' rekv lookups. Each reader is closed before the next ExecuteReader, because SqlClient
            ' allows only one open reader per connection unless multiple active result sets are
            ' enabled. Skipping a Close would make the next ExecuteReader throw. The Finally
            ' disposes the connection even when a query throws. There is no Catch, so the
            ' exception then leaves Page_Load.
            Dim con15 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            Dim cmd15 As SqlCommand
            Dim reader15 As SqlDataReader
            Try
                cmd15 = New SqlCommand("SELECT parent, viv, usv FROM login9 where text = @text;", con15)
                ' CStr of an unset session value gives Nothing, and If then supplies the empty
                ' string, so the parameter is bound to '' rather than to a null value.
                cmd15.Parameters.AddWithValue("@text", If(CStr(Session("usverr")), ""))

                con15.Open()
                reader15 = cmd15.ExecuteReader()
                ' If several login9 rows share the same text, the loop keeps the values from the
                ' last row read. GetString, GetBoolean and GetDecimal do not convert types and
                ' throw on NULL. parent must therefore be a non-null string, viv a non-null bit
                ' and usv a non-null decimal.
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        ' Console output goes to the server process's standard output, not to the
                        ' page. The WriteLine calls throughout this method change nothing the user
                        ' sees, but they do call the typed getters, so a NULL column throws here
                        ' even before the assignments below.
                        Console.WriteLine(reader15.GetString(0) & vbTab & reader15.GetBoolean(1) & vbTab & reader15.GetDecimal(2))
                        Session("aab") = reader15.GetString(0)
                        parentKey = reader15.GetString(0)
                        ' viv sets ownDocumentsOnly for this request and is also kept in
                        ' Session("vivas"). When several rows match, the last row read decides
                        ' both, together with rightsSet and the parent values in aab and
                        ' parentKey.
                        ownDocumentsOnly = reader15.GetBoolean(1)
                        rightsSet = reader15.GetDecimal(2)
                        Session("vivas") = reader15.GetBoolean(1)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                ' Resolves the user's parent. The query finds the login9 row whose key equals
                ' parentKey and whose own parent column is '0_'. The per-record checks and the
                ' restricted lists accept a record when any pop column holds either the user's own
                ' name or this parent text. When no row matches, aad is not written here and keeps
                ' its value from an earlier request of the session.
                cmd15 = New SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", con15)
                cmd15.Parameters.AddWithValue("@key", parentKey)
                ' Call Read before accessing the data.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetString(0) & vbTab & reader15.GetString(1))
                        ' aad is stored trimmed, and the per-record checks compare it with trimmed
                        ' pop values, so trailing spaces in login9.text do not block a match.
                        Session("aad") = Trim(reader15.GetString(0))
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                ' rightsSet is the usv read from login9, or 0 when the user has no row. The kl flag of
                ' the login10 row named by the category text decides whether that category is
                ' offered.
                cmd15 = New SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(rightsSet) & " and text='Входящая корреспонденция' ;", con15)

                ' Str gives non-negative numbers a leading space, so rightsSet 3 builds "usv =
                ' 3", which SQL Server reads as 3. A matching row sets prva1 from kl. If several
                ' rows match, the last one wins, and no matching row leaves prva1 False.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetString(0) & vbTab & reader15.GetBoolean(1))
                        prva1 = reader15.GetBoolean(1)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                ' The same lookup for the second category text; its kl decides prva2 and therefore
                ' whether "Исходящие" stays in DropDownList1.
                cmd15 = New SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(rightsSet) & " and text='Исходящая корреспонденция' ;", con15)
                ' Call Read before accessing the data.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetString(0) & vbTab & reader15.GetBoolean(1))
                        prva2 = reader15.GetBoolean(1)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                ' The same lookup for the third category text; its kl decides prva3 and therefore
                ' whether "Внутренние" stays in DropDownList1.
                cmd15 = New SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(rightsSet) & " and text='Внутренние документы' ;", con15)
                ' Call Read before accessing the data.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetString(0) & vbTab & reader15.GetBoolean(1))
                        prva3 = reader15.GetBoolean(1)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                ' Items.Remove with a string drops the matching item and does nothing when no item
                ' matches. The removal runs on every request, postbacks included, so the list does
                ' not offer a category whose login10 flag is False on any request.
                If prva1 = 0 Then
                    DropDownList1.Items.Remove("Входящие")
                End If
                If prva2 = 0 Then
                    DropDownList1.Items.Remove("Исходящие")
                End If
                If prva3 = 0 Then
                    DropDownList1.Items.Remove("Внутренние")
                End If

                ' storedOrganisation is read before the rekv block below may set orgaa. On the request
                ' that first stores orgaa, the second rekv lookup still sees the old session value.
                storedOrganisation = Session("orgaa")
                ' Only on a first load is a stored organization name longer than one character
                ' preselected in DropDownList2. On postbacks the user's own selection in that list
                ' is kept.
                If IsPostBack = False Then
                    If Len(Trim(storedOrganisation)) > 1 Then DropDownList2.SelectedValue = storedOrganisation
                End If

                ' The rekv fallback is entered while Session("babba") is not 1. An unset babba
                ' compares as 0 in the late-bound test, so the fallback is entered on a session's
                ' first requests. It changes anything only when rekv has no row with nn = 1.
                If Session("babba") <> 1 Then

                    Dim needsDefault As Decimal
                    needsDefault = 0

                    ' Only whether a row with nn = 1 exists matters here; none of the selected
                    ' columns is read.
                    cmd15 = New SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where nn=1 ;", con15)
                    reader15 = cmd15.ExecuteReader()
                    If reader15.HasRows Then
                        needsDefault = 0
                    Else
                        needsDefault = 1
                    End If
                    reader15.Close()
                    If needsDefault = 1 Then

                        ' Without an nn = 1 row, all rekv rows are read in descending nn order.
                        ' Each row overwrites nis and baas, so both end at the smallest nn; with
                        ' rows 7, 4 and 2, baas ends at 2. On a first load, each row whose naim is
                        ' longer than one character selects that organization and sets babba and
                        ' orgaa. The last such row read, the one with the smallest nn, wins. An
                        ' empty table sets nis and baas to 0.
                        cmd15 = New SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3,naim FROM rekv ORDER BY nn DESC;", con15)
                        ' Call Read before accessing the data.
                        reader15 = cmd15.ExecuteReader()
                        If reader15.HasRows Then
                            ' Call Read before accessing data. 
                            While reader15.Read()
                                Console.WriteLine(reader15.GetDecimal(0) & vbTab & reader15.GetString(1) & vbTab & reader15.GetString(2) & vbTab & reader15.GetString(3) & vbTab & reader15.GetString(4) & vbTab & reader15.GetString(5) & vbTab & reader15.GetString(6) & vbTab & reader15.GetString(7))
                                nis = reader15.GetDecimal(0)
                                Session("baas") = nis
                                If IsPostBack = False Then
                                    If Len(Trim(reader15.GetString(7))) > 1 Then
                                        DropDownList2.SelectedValue = reader15.GetString(7)
                                        ' In this method babba is written only here, on a first
                                        ' load where the row has a usable naim. Postbacks and rows
                                        ' with blank names leave it unset, so the fallback check
                                        ' repeats on later requests.
                                        Session("babba") = 1
                                        organisationName = reader15.GetString(7)
                                        Session("orgaa") = organisationName
                                    End If
                                End If
                            End While
                        Else
                            nis = 0
                            Session("baas") = 0
                        End If
                        reader15.Close()

                        needsDefault = 0

                    End If
                End If

                ' The organization chosen in DropDownList2 gives baas and the pre and pos columns.
                ' The lookup by storedOrganisation runs after this one and overrides all of them when it
                ' finds a row.
                cmd15 = New SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where naim=@naim;", con15)
                ' The trimmed SelectedValue of DropDownList2 is bound as @naim. On a first load
                ' this is the value preselected above or by the fallback. Each matching row
                ' overwrites baas, nis and the six pre and pos strings. With duplicate naim values
                ' the last row read wins, and no match leaves them as they were.
                cmd15.Parameters.AddWithValue("@naim", Trim(DropDownList2.SelectedValue))
                ' Call Read before accessing the data.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetDecimal(0) & vbTab & reader15.GetString(1) & vbTab & reader15.GetString(2) & vbTab & reader15.GetString(3) & vbTab & reader15.GetString(4) & vbTab & reader15.GetString(5) & vbTab & reader15.GetString(6))
                        Session("baas") = reader15.GetDecimal(0)
                        nis = reader15.GetDecimal(0)
                        con = reader15.GetString(1)
                        con1 = reader15.GetString(2)
                        con2 = reader15.GetString(3)
                        str0 = reader15.GetString(4)
                        str1 = reader15.GetString(5)
                        str2 = reader15.GetString(6)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()

                cmd15 = New SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where naim=@naim;", con15)
                ' Example: orgaa holds organization A and the user has just picked B in
                ' DropDownList2. The lookup above sets B's nn and pre and pos values, and this
                ' lookup replaces them with A's. When orgaa names no rekv row, B's values stand.
                cmd15.Parameters.AddWithValue("@naim", Trim(storedOrganisation))
                ' Call Read before accessing the data.
                reader15 = cmd15.ExecuteReader()
                If reader15.HasRows Then
                    ' Call Read before accessing data. 
                    While reader15.Read()
                        Console.WriteLine(reader15.GetDecimal(0) & vbTab & reader15.GetString(1) & vbTab & reader15.GetString(2) & vbTab & reader15.GetString(3) & vbTab & reader15.GetString(4) & vbTab & reader15.GetString(5) & vbTab & reader15.GetString(6))
                        Session("baas") = reader15.GetDecimal(0)
                        nis = reader15.GetDecimal(0)
                        con = reader15.GetString(1)
                        con1 = reader15.GetString(2)
                        con2 = reader15.GetString(3)
                        str0 = reader15.GetString(4)
                        str1 = reader15.GetString(5)
                        str2 = reader15.GetString(6)
                    End While
                Else
                    Console.WriteLine("No rows found.")
                End If
                reader15.Close()
                con15.Close()

            Finally

                If con15 IsNot Nothing Then
                    con15.Dispose()
                End If
            End Try

            Dim url1 As String = Request.Url.AbsoluteUri.ToString()
            ' The link number is taken from the full URL. InStrRev gives the 1-based position of
            ' the last "=", and varr1 keeps everything after it, so for .../Default.aspx?id=42 it
            ' is "42". A URL without "=" gives position 0. varr1 then becomes the whole URL, and
            ' varr3 below becomes empty and matches no link key.
            Dim index1 As Integer = InStrRev(url1, "=")

            Dim varr1 As String = Right(url1, Len(url1) - index1)

            ' The Replace calls run in this order and are case-sensitive, so only the exact
            ' lower-case and upper-case spellings listed are removed. Because order matters, a
            ' later step can act on text that an earlier step joined. For example, "fr--om" loses
            ' "--" and becomes "from", which the "from" step then removes. A plain number such as
            ' "42" passes through unchanged.
            varr1 = Replace(varr1, "'", "")
            varr1 = Replace(varr1, "»", "")
            varr1 = Replace(varr1, "«", "")
            varr1 = Replace(varr1, "--", "")
            varr1 = Replace(varr1, "%", "")
            varr1 = Replace(varr1, "*", "")
            varr1 = Replace(varr1, "+", "")
            varr1 = Replace(varr1, "from", "")
            varr1 = Replace(varr1, "FROM", "")
            varr1 = Replace(varr1, "or", "")
            varr1 = Replace(varr1, "OR", "")
            varr1 = Replace(varr1, "and", "")
            varr1 = Replace(varr1, "AND", "")
            varr1 = Replace(varr1, "select", "")
            varr1 = Replace(varr1, "SELECT", "")
            varr1 = Replace(varr1, "union", "")
            varr1 = Replace(varr1, "UNION", "")
            varr1 = Replace(varr1, "where", "")
            varr1 = Replace(varr1, "WHERE", "")
            varr1 = Replace(varr1, "update", "")
            varr1 = Replace(varr1, "UPDATE", "")
            varr1 = Replace(varr1, "drop", "")
            varr1 = Replace(varr1, "DROP", "")
            varr1 = Replace(varr1, "table", "")
            varr1 = Replace(varr1, "TABLE", "")

            ' varr2 is the URL up to and including the last "=", and varr3 is its last three
            ' characters, the link key. For .../Default.aspx?id=42, varr3 is "id=". The branches
            ' below treat "id=" as a record number, and "if=", "ip=" and "ig=" as row numbers in
            ' the file tables of the current category.
            Dim varr2 As String = Left(url1, index1)
            Dim varr3 As String = Right(varr2, 3)
            Dim storedRegister As String = Session("jura0")

            ' On a first load, a stored category in jura0 is restored into DropDownList1. On a
            ' postback where the stored category differs from the current selection, the session
            ' number for the key in the current URL is set to 0; only that one key is reset. After
            ' a redirect to the bare Default.aspx, the URL has no "=", so this reset finds no key
            ' and does nothing.
            If IsPostBack = False Then
                If storedRegister = "Входящие" Or storedRegister = "Исходящие" Or storedRegister = "Внутренние" Then DropDownList1.SelectedValue = storedRegister
            Else
                If storedRegister <> DropDownList1.SelectedValue Then
                    If storedRegister = "Входящие" Or storedRegister = "Исходящие" Or storedRegister = "Внутренние" Then
                        If varr3 = "id=" Then Session("nini") = 0
                        If varr3 = "if=" Then Session("nfnf") = 0
                        If varr3 = "ip=" Then Session("nfnfp") = 0
                        If varr3 = "ig=" Then Session("nfnfg") = 0

                    End If

                End If
            End If

            ' Each category branch works in two parts. First, the file lookups below turn positive
            ' session numbers into visible buttons labelled with the stored file name. Then the
            ' URL decides between showing a record from the session, when the URL ends in aspx,
            ' and taking a new number from the query string.
            If DropDownList1.SelectedValue = "Входящие" Then

                ' nfnf names a fotvx row by dopn, and its put column gives the file name for
                ' Button8. The number is joined into the SQL with Str, so 42 becomes " 42". If no
                ' row matches, fill221 stays empty and the button still appears, showing only the
                ' label text.
                If Session("nfnf") > 0 Then

                    Dim fill221 As String

                    fill221 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT put FROM fotvx where dopn = " & Str(Session("nfnf")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill221 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()

                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button8.Text = "Открыть файл " & Trim(fill221)
                    Button8.Visible = True
                    SetFocus(Button8)
                Else
                    Button8.Visible = False
                End If

                ' nfnfp names a vxpril row by nono, and its pdf column labels Button3. A missing
                ' row gives a visible button with no file name, as above.
                If Session("nfnfp") > 0 Then

                    Dim fill222 As String

                    fill222 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT pdf FROM vxpril where nono = " & Str(Session("nfnfp")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill222 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()
                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button3.Text = "Открыть файл " & Trim(fill222)
                    Button3.Visible = True
                    SetFocus(Button3)
                Else
                    Button3.Visible = False
                End If

                ' nfnfg names an avxof row by dopn, and its foto1 column labels Button5. A missing
                ' row gives a visible button with no file name.
                If Session("nfnfg") > 0 Then

                    Dim fill223 As String

                    fill223 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT foto1 FROM avxof where dopn = " & Str(Session("nfnfg")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill223 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()
                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button5.Text = "Открыть файл " & Trim(fill223)
                    Button5.Visible = True
                    SetFocus(Button5)
                Else
                    Button5.Visible = False
                End If

                ' A URL ending in "aspx" carries no query string, which is the form the redirects
                ' below produce. Records are shown from session values only on such requests, and
                ' any URL such as ...?id=42 goes to the else branch instead. Example: opening
                ' ?id=42 for a permitted record stores nini 42 and redirects. The next request, to
                ' Default.aspx, lands here and shows vx record 42 in Panel4.
                If Right(Request.Url.AbsoluteUri.ToString(), 4) = "aspx" Then

                    ' A positive nini switches from the list panel, Panel3, to the incoming detail
                    ' panel, Panel4. A Session("nini") that was never set compares as 0 and takes
                    ' the else branch.
                    If Session("nini") > 0 Then
                        Panel3.Visible = False
                        Panel4.Visible = True
                        Panel5.Visible = False
                        Panel6.Visible = False

                        Dim con23 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim cmd23 As SqlCommand
                        Dim reader23 As SqlDataReader
                        Try
                            ' The 26 columns are read by position. GetBoolean(17) is ktr and
                            ' GetDecimal(18) is period; every other column must be a non-null
                            ' string, or its typed getter throws. Changing the column list means
                            ' changing every index below. If no vx row has this nom, Panel4 is
                            ' still shown and its labels keep the text they held before.
                            cmd23 = New SqlCommand("SELECT nmestonah,datt0,nosit,tip,otpr,Nish,Datish0,Pol,Dop5,tema,Dop6,dapo0,Dresol0,Dop4,Nashin,Nashdat0,dkk0,ktr,period,Dsnk0,Otmet,Mestonah,Dop1,Dop2,Dop3,foto2 FROM vx where nom = " & Str(Session("nini")) & ";", con23)

                            con23.Open()
                            reader23 = cmd23.ExecuteReader()
                            If reader23.HasRows Then
                                ' Call Read before accessing data. 
                                While reader23.Read()
                                    Console.WriteLine(reader23.GetString(0) & vbTab & reader23.GetString(1) & vbTab & reader23.GetString(2) & vbTab & reader23.GetString(3) & vbTab & reader23.GetString(4) & vbTab & reader23.GetString(5) & vbTab & reader23.GetString(6) & vbTab & reader23.GetString(7) & vbTab & reader23.GetString(8) & vbTab & reader23.GetString(9) & vbTab & reader23.GetString(10) & vbTab & reader23.GetString(11) & vbTab & reader23.GetString(12) & vbTab & reader23.GetString(13) & vbTab & reader23.GetString(14) & vbTab & reader23.GetString(15) & vbTab & reader23.GetString(16) & vbTab & reader23.GetBoolean(17) & vbTab & reader23.GetDecimal(18) & vbTab & reader23.GetString(19) & vbTab & reader23.GetString(20) & vbTab & reader23.GetString(21) & vbTab & reader23.GetString(22) & vbTab & reader23.GetString(23) & vbTab & reader23.GetString(24) & vbTab & reader23.GetString(25))
                                    Me.Nomervx.Text = reader23.GetString(0)
                                    Datvx.Text = reader23.GetString(1)
                                    Nositvx.Text = reader23.GetString(2)
                                    Tipvx.Text = reader23.GetString(3)
                                    Otprvx.Text = reader23.GetString(4)
                                    Nishvx.Text = reader23.GetString(5)
                                    Datishvx.Text = reader23.GetString(6)
                                    Polvx.Text = reader23.GetString(7)
                                    Dop5vx.Text = reader23.GetString(8)
                                    Temavx.Text = reader23.GetString(9)
                                    Dop6vx.Text = reader23.GetString(10)
                                    Dapovx.Text = reader23.GetString(11)
                                    Dresolvx.Text = reader23.GetString(12)
                                    Dop4vx.Text = reader23.GetString(13)
                                    Nashinvx.Text = reader23.GetString(14)
                                    Nashdatvx.Text = reader23.GetString(15)
                                    Dkkvx.Text = reader23.GetString(16)
                                    If reader23.GetBoolean(17) Then
                                        Ktrvx.Text = "Да"
                                    Else
                                        Ktrvx.Text = "Нет"
                                    End If
                                    ' period values 0 to 3 map to the four text values. Any other
                                    ' value matches none of the tests and leaves Periodvx.Text
                                    ' unchanged.
                                    If reader23.GetDecimal(18) = 0 Then
                                        Periodvx.Text = "Разово"
                                    End If
                                    If reader23.GetDecimal(18) = 1 Then
                                        Periodvx.Text = "Ежемесячно"
                                    End If
                                    If reader23.GetDecimal(18) = 2 Then
                                        Periodvx.Text = "Ежеквартально"
                                    End If
                                    If reader23.GetDecimal(18) = 3 Then
                                        Periodvx.Text = "Ежегодно"
                                    End If
                                    Dsnkvx.Text = reader23.GetString(19)
                                    Otmetvx.Text = reader23.GetString(20)
                                    Mestonahvx.Text = reader23.GetString(21)
                                    Dop1vx.Text = reader23.GetString(22)
                                    Dop2vx.Text = reader23.GetString(23)
                                    Dop3vx.Text = reader23.GetString(24)
                                    ' A blank foto2 hides Panel7. Otherwise Button9 is labelled
                                    ' with the trimmed file name and Panel7 is shown.
                                    If Trim(reader23.GetString(25)) = "" Then
                                        Panel7.Visible = False
                                    Else
                                        Button9.Text = "Открыть файл " & Trim(reader23.GetString(25))
                                        Label1.Text = "Произвольный файл: "
                                        Panel7.Visible = True
                                    End If
                                End While
                            Else
                                Console.WriteLine("No rows found.")
                            End If
                            reader23.Close()
                            con23.Close()

                        Finally

                            If con23 IsNot Nothing Then
                                con23.Dispose()
                            End If
                        End Try

                    Else
                        ' A nini of 0 or less, or an unset nini, shows the list panel, and 0 is
                        ' written back, so an unset or negative value becomes 0 in the session.
                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0
                    End If

                Else
                    ' On a request whose URL has a query string, all three file numbers are
                    ' cleared first, so only the link being followed can set one. nini is not
                    ' cleared here and is written only for an id= link.
                    Session("nfnf") = 0
                    Session("nfnfp") = 0
                    Session("nfnfg") = 0

                    ' When ownDocumentsOnly is False (the viv flag from login9), the per-record
                    ' check is skipped and any number in the URL is stored as is. CInt rounds
                    ' halves to even, so "42.5" gives 42 and "43.5" gives 44.
                    If ownDocumentsOnly = False Then
                        If varr3 = "id=" Then
                            ' CInt rejects text that is not a number and throws, for example
                            ' InvalidCastException for "abc" or OverflowException for
                            ' "9999999999". There is no Try around these conversions, so such a
                            ' link ends the request with that exception.
                            Session("nini") = CInt(varr1)
                        End If
                        If varr3 = "if=" Then
                            Session("nfnf") = CInt(varr1)
                        End If
                        If varr3 = "ip=" Then
                            Session("nfnfp") = CInt(varr1)
                        End If
                        If varr3 = "ig=" Then
                            Session("nfnfg") = CInt(varr1)
                        End If
                        ' Response.Redirect ends the current request at this call, so nothing
                        ' after it runs, including the list and grid code. The browser then
                        ' requests the bare Default.aspx, which takes the aspx branch above.
                        Response.Redirect("Default.aspx")
                    Else

                        ' When ownDocumentsOnly is True, the record's pop1 to pop5 must contain either
                        ' usverr or aad after Trim. Otherwise the session id is set to 0. If the
                        ' record does not exist, this block does not write the session value at
                        ' all.
                        If varr3 = "id=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' @nom is bound as the cleaned text varr1, so SQL Server converts
                                ' it to the type of nom. A value that does not convert makes
                                ' ExecuteReader fail.
                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vx where nom = @nom;", con99)
                                cmd99.Parameters.AddWithValue("@nom", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        ' Each pop column is trimmed and compared with usverr and
                                        ' with aad; the session values themselves are not trimmed.
                                        ' Example: with usverr "user1", a pop3 of "user1 " trims
                                        ' to "user1" and matches, so nini becomes 42. If all five
                                        ' pop columns hold other names, nini becomes 0 and the
                                        ' redirected page shows the list.
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nini") = CInt(varr1) Else Session("nini") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' A file id is checked in two steps. The fotvx row's nnreg gives the
                        ' owning vx record, and that record's pop columns decide access. If no
                        ' fotvx row matches, fotvxRecord keeps its default 0 and the second query
                        ' looks up nom 0.
                        If varr3 = "if=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' @dopn is the file number from the link. When several fotvx rows
                                ' share it, the loop keeps the nnreg of the last row read.
                                cmd99 = New SqlCommand("SELECT nnreg FROM fotvx where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        fotvxRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                ' The owner record number is joined in with Str, so nnreg 17
                                ' becomes " 17" in the SQL. The first reader on con99 was closed
                                ' above, which this second ExecuteReader on the same connection
                                ' requires.
                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vx where nom = " & Str(fotvxRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        ' A match stores the file number from the link, not the
                                        ' owner record number, in nfnf. On the next request that
                                        ' number selects the fotvx row whose put column labels
                                        ' Button8.
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnf") = CInt(varr1) Else Session("nfnf") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' An ip= link names a vxpril row by nono. Its nomm column gives the owning
                        ' vx record, and the same pop check decides nfnfp. With no matching vxpril
                        ' row, vxprilRecord stays 0 and the owner query looks up nom 0.
                        If varr3 = "ip=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                cmd99 = New SqlCommand("SELECT nomm FROM vxpril where nono = @nono;", con99)
                                cmd99.Parameters.AddWithValue("@nono", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        vxprilRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vx where nom = " & Str(vxprilRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnfp") = CInt(varr1) Else Session("nfnfp") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' An ig= link names an avxof row by dopn. Its nnreg gives the owning vx
                        ' record, and that record's pop columns decide nfnfg. An unmatched id
                        ' leaves avxofRecord at 0.
                        If varr3 = "ig=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                cmd99 = New SqlCommand("SELECT nnreg FROM avxof where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        avxofRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vx where nom = " & Str(avxofRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnfg") = CInt(varr1) Else Session("nfnfg") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' The redirect happens whether or not any key matched. A query such as
                        ' ?x=1 therefore also ends at the bare Default.aspx, with the file numbers
                        ' cleared.
                        Response.Redirect("Default.aspx")

                    End If

                End If

            End If

            ' The outgoing branch handles only nfnf and nfnfg. It has no ip= case and neither
            ' reads nor clears nfnfp, which keeps whatever value an earlier category left.
            If DropDownList1.SelectedValue = "Исходящие" Then

                ' nfnf names a fotis row here, and its put column labels Button1. A missing row
                ' gives a visible button with no file name.
                If Session("nfnf") > 0 Then

                    Dim fill2211 As String
                    fill2211 = ""
                    Dim con221 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd221 As SqlCommand
                    Dim reader221 As SqlDataReader
                    Try
                        cmd221 = New SqlCommand("SELECT put FROM fotis where dopn = " & Str(Session("nfnf")) & ";", con221)

                        con221.Open()
                        reader221 = cmd221.ExecuteReader()
                        If reader221.HasRows Then
                            ' Call Read before accessing data. 
                            While reader221.Read()
                                fill2211 = reader221.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader221.Close()
                        con221.Close()

                    Finally

                        If con221 IsNot Nothing Then
                            con221.Dispose()
                        End If
                    End Try

                    Button1.Text = "Открыть файл " & Trim(fill2211)
                    Button1.Visible = True
                    SetFocus(Button1)
                Else
                    Button1.Visible = False
                End If

                ' nfnfg names an aisof row by dopn, and its foto1 column labels Button6.
                If Session("nfnfg") > 0 Then

                    Dim fill223 As String

                    fill223 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT foto1 FROM aisof where dopn = " & Str(Session("nfnfg")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill223 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()
                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button6.Text = "Открыть файл " & Trim(fill223)
                    Button6.Visible = True
                    SetFocus(Button6)
                Else
                    Button6.Visible = False
                End If

                If Right(Request.Url.AbsoluteUri.ToString(), 4) = "aspx" Then

                    ' A positive nini shows Panel5 and loads the [is] row whose nomis equals it.
                    ' The table name is bracketed because IS is a reserved word in SQL.
                    If Session("nini") > 0 Then
                        Panel3.Visible = False
                        Panel4.Visible = False
                        Panel5.Visible = True
                        Panel6.Visible = False

                        Dim recipients As String
                        Dim con241 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim cmd241 As SqlCommand
                        Dim reader241 As SqlDataReader
                        Try
                            cmd241 = New SqlCommand("SELECT nmestonah,datt0,vxnom,dvxo0,nosit,tip,pol,nvxpol,dpol0,otprav,ispol,namdok,tema,Mestonah,dsk0,kon,period,datisp0,Dop1,Dop2,Dop3,foto2,doppol1,doppol2,doppol3,doppol4 FROM [is] where nomis = " & Str(Session("nini")) & ";", con241)

                            con241.Open()
                            reader241 = cmd241.ExecuteReader()
                            If reader241.HasRows Then
                                ' Call Read before accessing data. 
                                While reader241.Read()
                                    Console.WriteLine(reader241.GetString(0) & vbTab & reader241.GetString(1) & vbTab & reader241.GetString(2) & vbTab & reader241.GetString(3) & vbTab & reader241.GetString(4) & vbTab & reader241.GetString(5) & vbTab & reader241.GetString(6) & vbTab & reader241.GetString(7) & vbTab & reader241.GetString(8) & vbTab & reader241.GetString(9) & vbTab & reader241.GetString(10) & vbTab & reader241.GetString(11) & vbTab & reader241.GetString(12) & vbTab & reader241.GetString(13) & vbTab & reader241.GetString(14) & vbTab & reader241.GetBoolean(15) & vbTab & reader241.GetDecimal(16) & vbTab & reader241.GetString(17) & vbTab & reader241.GetString(18) & vbTab & reader241.GetString(19) & vbTab & reader241.GetString(20) & vbTab & reader241.GetString(21) & vbTab & reader241.GetString(22) & vbTab & reader241.GetString(23) & vbTab & reader241.GetString(24) & vbTab & reader241.GetString(25))
                                    Nomeris.Text = reader241.GetString(0)
                                    Datis.Text = reader241.GetString(1)
                                    Nomvxis.Text = reader241.GetString(2)
                                    Datvxis.Text = reader241.GetString(3)
                                    Nositis.Text = reader241.GetString(4)
                                    Tipis.Text = reader241.GetString(5)
                                    ' The recipient text starts with the trimmed pol and appends
                                    ' each non-blank doppol1 to doppol4, at positions 22 to 25,
                                    ' joined by ", ". Example: pol "Dept A", doppol1 blank and
                                    ' doppol2 "Dept B" give "Dept A, Dept B".
                                    recipients = Trim(reader241.GetString(6))
                                    If Trim(reader241.GetString(22)) = "" Then
                                    Else
                                        recipients = recipients & ", " & Trim(reader241.GetString(22))
                                    End If
                                    If Trim(reader241.GetString(23)) = "" Then
                                    Else
                                        recipients = recipients & ", " & Trim(reader241.GetString(23))
                                    End If
                                    If Trim(reader241.GetString(24)) = "" Then
                                    Else
                                        recipients = recipients & ", " & Trim(reader241.GetString(24))
                                    End If
                                    If Trim(reader241.GetString(25)) = "" Then
                                    Else
                                        recipients = recipients & ", " & Trim(reader241.GetString(25))
                                    End If
                                    Polis.Text = recipients
                                    Nvxpolis.Text = reader241.GetString(7)
                                    Dpolis.Text = reader241.GetString(8)
                                    Otpravis.Text = reader241.GetString(9)
                                    Ispolis.Text = reader241.GetString(10)
                                    Namdokis.Text = reader241.GetString(11)
                                    Temais.Text = reader241.GetString(12)
                                    Mestonahis.Text = reader241.GetString(13)
                                    Dskis.Text = reader241.GetString(14)
                                    ' kon at position 15 is read as a bit and period at position
                                    ' 16 as a decimal. Every other selected column is read as a
                                    ' string, and a NULL in any of them throws.
                                    If reader241.GetBoolean(15) Then
                                        Konis.Text = "Да"
                                    Else
                                        Konis.Text = "Нет"
                                    End If
                                    ' period values 0 to 3 map to the four text values. Any other
                                    ' value leaves Periodis.Text as it was.
                                    If reader241.GetDecimal(16) = 0 Then
                                        Periodis.Text = "Разово"
                                    End If
                                    If reader241.GetDecimal(16) = 1 Then
                                        Periodis.Text = "Ежемесячно"
                                    End If
                                    If reader241.GetDecimal(16) = 2 Then
                                        Periodis.Text = "Ежеквартально"
                                    End If
                                    If reader241.GetDecimal(16) = 3 Then
                                        Periodis.Text = "Ежегодно"
                                    End If
                                    Datispis.Text = reader241.GetString(17)
                                    Dop1is.Text = reader241.GetString(18)
                                    Dop2is.Text = reader241.GetString(19)
                                    Dop3is.Text = reader241.GetString(20)
                                    ' A blank foto2, at position 21, hides Panel8. Otherwise
                                    ' Button10 shows the trimmed file name and Panel8 is shown.
                                    If Trim(reader241.GetString(21)) = "" Then
                                        Panel8.Visible = False
                                    Else
                                        Button10.Text = "Открыть файл " & Trim(reader241.GetString(21))
                                        Label2.Text = "Произвольный файл: "
                                        Panel8.Visible = True
                                    End If
                                End While
                            Else
                                Console.WriteLine("No rows found.")
                            End If
                            reader241.Close()
                            con241.Close()

                        Finally

                            If con241 IsNot Nothing Then
                                con241.Dispose()
                            End If
                        End Try

                    Else
                        ' A nini of 0 or less, or an unset nini, shows the list panel and stores
                        ' 0, as in the incoming branch.
                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0
                    End If

                Else
                    ' Only nfnf and nfnfg are cleared here. The checks below follow the incoming
                    ' ones but use [is] by nomis, and the fotis and aisof tables for file links.
                    Session("nfnf") = 0
                    Session("nfnfg") = 0
                    If ownDocumentsOnly = False Then
                        If varr3 = "id=" Then
                            Session("nini") = CInt(varr1)
                        End If
                        If varr3 = "if=" Then
                            Session("nfnf") = CInt(varr1)
                        End If
                        If varr3 = "ig=" Then
                            Session("nfnfg") = CInt(varr1)
                        End If
                        Response.Redirect("Default.aspx")
                    Else

                        If varr3 = "id=" Then

                            Dim con29 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd29 As SqlCommand
                            Dim reader29 As SqlDataReader
                            Try
                                ' @nomis binds the cleaned link text. A matching [is] row passes
                                ' when a trimmed pop column equals usverr or aad, and no row
                                ' leaves nini unchanged.
                                cmd29 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM [is] where nomis = @nomis;", con29)
                                cmd29.Parameters.AddWithValue("@nomis", varr1)
                                con29.Open()
                                reader29 = cmd29.ExecuteReader()
                                If reader29.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader29.Read()
                                        Console.WriteLine(reader29.GetString(0) & vbTab & reader29.GetString(1) & vbTab & reader29.GetString(2) & vbTab & reader29.GetString(3) & vbTab & reader29.GetString(4))
                                        If Trim(reader29.GetString(0)) = Session("usverr") Or Trim(reader29.GetString(1)) = Session("usverr") Or Trim(reader29.GetString(2)) = Session("usverr") Or Trim(reader29.GetString(3)) = Session("usverr") Or Trim(reader29.GetString(4)) = Session("usverr") Or Trim(reader29.GetString(0)) = Session("aad") Or Trim(reader29.GetString(1)) = Session("aad") Or Trim(reader29.GetString(2)) = Session("aad") Or Trim(reader29.GetString(3)) = Session("aad") Or Trim(reader29.GetString(4)) = Session("aad") Then Session("nini") = CInt(varr1) Else Session("nini") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader29.Close()
                                con29.Close()

                            Finally

                                If con29 IsNot Nothing Then
                                    con29.Dispose()
                                End If
                            End Try

                        End If

                        If varr3 = "if=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' fotis.nnreg gives the owning [is] record. With no fotis row,
                                ' fotisRecord stays 0 and the owner query looks up nomis 0.
                                cmd99 = New SqlCommand("SELECT nnreg FROM fotis where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        fotisRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM [is] where nomis = " & Str(fotisRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        ' As in the incoming branch, the value stored is the file
                                        ' number from the link, which the next request uses to
                                        ' label Button1.
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnf") = CInt(varr1) Else Session("nfnf") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' aisof.nnreg gives the owning [is] record. An unmatched id leaves
                        ' aisofRecord at 0.
                        If varr3 = "ig=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                cmd99 = New SqlCommand("SELECT nnreg FROM aisof where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        aisofRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM [is] where nomis = " & Str(aisofRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnfg") = CInt(varr1) Else Session("nfnfg") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()
                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If
                        ' Redirects after any of the checks, ending this request as in the
                        ' incoming branch.
                        Response.Redirect("Default.aspx")

                    End If

                End If

            End If

            ' The internal branch uses fotvnu, vnpril and avnof for the three file kinds and the
            ' vnu table for records. Panel6 is its detail panel, and Buttons 2, 4 and 7 are its
            ' file buttons.
            If DropDownList1.SelectedValue = "Внутренние" Then
                If Session("nfnf") > 0 Then

                    Dim fill222 As String

                    fill222 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        ' nfnf names a fotvnu row by dopn, and its put column labels Button2. Str
                        ' gives the stored number a leading space in the SQL.
                        cmd22 = New SqlCommand("SELECT put FROM fotvnu where dopn = " & Str(Session("nfnf")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill222 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()

                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button2.Text = "Открыть файл " & Trim(fill222)
                    Button2.Visible = True
                    SetFocus(Button2)
                Else
                    Button2.Visible = False
                End If

                ' nfnfp names a vnpril row by nono, and its pdf column labels Button4.
                If Session("nfnfp") > 0 Then

                    Dim fill222 As String

                    fill222 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT pdf FROM vnpril where nono = " & Str(Session("nfnfp")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill222 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()

                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button4.Text = "Открыть файл " & Trim(fill222)
                    Button4.Visible = True
                    SetFocus(Button4)
                Else
                    Button4.Visible = False
                End If

                ' nfnfg names an avnof row by dopn, and its foto1 column labels Button7.
                If Session("nfnfg") > 0 Then

                    Dim fill223 As String

                    fill223 = ""

                    Dim con22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    Dim cmd22 As SqlCommand
                    Dim reader22 As SqlDataReader
                    Try
                        cmd22 = New SqlCommand("SELECT foto1 FROM avnof where dopn = " & Str(Session("nfnfg")) & ";", con22)

                        con22.Open()
                        reader22 = cmd22.ExecuteReader()
                        If reader22.HasRows Then
                            ' Call Read before accessing data. 
                            While reader22.Read()
                                fill223 = reader22.GetString(0)
                            End While
                        Else
                            Console.WriteLine("No records returned.")
                        End If
                        reader22.Close()
                        con22.Close()
                    Finally

                        If con22 IsNot Nothing Then
                            con22.Dispose()
                        End If
                    End Try

                    Button7.Text = "Открыть файл " & Trim(fill223)
                    Button7.Visible = True
                    SetFocus(Button7)
                Else
                    Button7.Visible = False
                End If

                ' The same rule as in the other branches applies: only a URL without a query
                ' string shows a record from the session.
                If Right(Request.Url.AbsoluteUri.ToString(), 4) = "aspx" Then

                    If Session("nini") > 0 Then
                        Panel3.Visible = False
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = True

                        Dim con25 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim cmd25 As SqlCommand
                        Dim reader25 As SqlDataReader
                        Try
                            ' vnu is read by nomis with 20 columns. kon, at position 12, is a bit
                            ' and period, at 13, is a decimal; the rest are strings that must not
                            ' be NULL.
                            cmd25 = New SqlCommand("SELECT nmestonah,datt0,vxnom,tip,pol,otprav,ispol,dapo0,nosit,tema,Mestonah,dsk0,kon,period,datisp0,Dop1,Dop2,Dop3,foto2,poluch FROM vnu where nomis = " & Str(Session("nini")) & ";", con25)

                            con25.Open()
                            reader25 = cmd25.ExecuteReader()
                            If reader25.HasRows Then
                                ' Call Read before accessing data. 
                                While reader25.Read()
                                    Console.WriteLine(reader25.GetString(0) & vbTab & reader25.GetString(1) & vbTab & reader25.GetString(2) & vbTab & reader25.GetString(3) & vbTab & reader25.GetString(4) & vbTab & reader25.GetString(5) & vbTab & reader25.GetString(6) & vbTab & reader25.GetString(7) & vbTab & reader25.GetString(8) & vbTab & reader25.GetString(9) & vbTab & reader25.GetString(10) & vbTab & reader25.GetString(11) & vbTab & reader25.GetBoolean(12) & vbTab & reader25.GetDecimal(13) & vbTab & reader25.GetString(14) & vbTab & reader25.GetString(15) & vbTab & reader25.GetString(16) & vbTab & reader25.GetString(17) & vbTab & reader25.GetString(18) & vbTab & reader25.GetString(19))
                                    Nomervnu.Text = reader25.GetString(0)
                                    Datvnu.Text = reader25.GetString(1)
                                    Dopnomvnu.Text = reader25.GetString(2)
                                    Tipvnu.Text = reader25.GetString(3)
                                    ' Polvnu shows poluch, the last selected column, while
                                    ' Rasprvnu shows pol at position 4, so label order does not
                                    ' follow column order here.
                                    Polvnu.Text = reader25.GetString(19)
                                    Rasprvnu.Text = reader25.GetString(4)
                                    Otpravvn.Text = reader25.GetString(5)
                                    Ispolvn.Text = reader25.GetString(6)
                                    Dapovn.Text = reader25.GetString(7)
                                    Nositvn.Text = reader25.GetString(8)
                                    Temavn.Text = reader25.GetString(9)
                                    Mestonahvn.Text = reader25.GetString(10)
                                    Dskvn.Text = reader25.GetString(11)
                                    If reader25.GetBoolean(12) Then
                                        Konvn.Text = "Да"
                                    Else
                                        Konvn.Text = "Нет"
                                    End If
                                    ' period values 0 to 3 map to text. Values outside that range
                                    ' leave Periodvn.Text as it was.
                                    If reader25.GetDecimal(13) = 0 Then
                                        Periodvn.Text = "Разово"
                                    End If
                                    If reader25.GetDecimal(13) = 1 Then
                                        Periodvn.Text = "Ежемесячно"
                                    End If
                                    If reader25.GetDecimal(13) = 2 Then
                                        Periodvn.Text = "Ежеквартально"
                                    End If
                                    If reader25.GetDecimal(13) = 3 Then
                                        Periodvn.Text = "Ежегодно"
                                    End If
                                    Datispvn.Text = reader25.GetString(14)
                                    Dop1vn.Text = reader25.GetString(15)
                                    Dop2vn.Text = reader25.GetString(16)
                                    Dop3vn.Text = reader25.GetString(17)
                                    ' A blank foto2, at position 18, hides Panel9. Otherwise
                                    ' Button11 shows the trimmed file name and Panel9 is shown.
                                    If Trim(reader25.GetString(18)) = "" Then
                                        Panel9.Visible = False
                                    Else
                                        Button11.Text = "Открыть файл " & Trim(reader25.GetString(18))
                                        Label3.Text = "Произвольный файл: "
                                        Panel9.Visible = True
                                    End If
                                End While
                            Else
                                Console.WriteLine("No rows found.")
                            End If
                            reader25.Close()
                            con25.Close()

                        Finally

                            If con25 IsNot Nothing Then
                                con25.Dispose()
                            End If
                        End Try

                    Else
                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0
                    End If

                Else
                    ' All three file numbers are cleared, because this category accepts links of
                    ' all four kinds, as the incoming one does.
                    Session("nfnf") = 0
                    Session("nfnfp") = 0
                    Session("nfnfg") = 0
                    If ownDocumentsOnly = False Then
                        If varr3 = "id=" Then
                            Session("nini") = CInt(varr1)
                        End If
                        If varr3 = "if=" Then
                            Session("nfnf") = CInt(varr1)
                        End If
                        If varr3 = "ip=" Then
                            Session("nfnfp") = CInt(varr1)
                        End If
                        If varr3 = "ig=" Then
                            Session("nfnfg") = CInt(varr1)
                        End If
                        Response.Redirect("Default.aspx")
                    Else

                        If varr3 = "id=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' An id= link is checked against the vnu row with this nomis. No
                                ' row leaves nini unchanged.
                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vnu where nomis = @nomis;", con99)
                                cmd99.Parameters.AddWithValue("@nomis", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nini") = CInt(varr1) Else Session("nini") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()
                                con99.Close()

                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        If varr3 = "if=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' fotvnu.nnreg gives the owning vnu record. With no fotvnu row,
                                ' fotvnuRecord stays 0.
                                cmd99 = New SqlCommand("SELECT nnreg FROM fotvnu where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        fotvnuRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vnu where nomis = " & Str(fotvnuRecord) & ";", con99)
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnf") = CInt(varr1) Else Session("nfnf") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                con99.Close()
                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        If varr3 = "ip=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' vnpril.nomm gives the owning vnu record for an ip= link. An
                                ' unmatched id leaves vnprilRecord at 0.
                                cmd99 = New SqlCommand("SELECT nomm FROM vnpril where nono = @nono;", con99)
                                cmd99.Parameters.AddWithValue("@nono", varr1)

                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        vnprilRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vnu where nomis = " & Str(vnprilRecord) & ";", con99)

                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnfp") = CInt(varr1) Else Session("nfnfp") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                con99.Close()
                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        If varr3 = "ig=" Then

                            Dim con99 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim cmd99 As SqlCommand
                            Dim reader99 As SqlDataReader
                            Try
                                ' avnof.nnreg gives the owning vnu record for an ig= link. An
                                ' unmatched id leaves avnofRecord at 0.
                                cmd99 = New SqlCommand("SELECT nnreg FROM avnof where dopn = @dopn;", con99)
                                cmd99.Parameters.AddWithValue("@dopn", varr1)
                                con99.Open()
                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data. 
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetDecimal(0))
                                        avnofRecord = reader99.GetDecimal(0)
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                cmd99 = New SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5 FROM vnu where nomis = " & Str(avnofRecord) & ";", con99)

                                reader99 = cmd99.ExecuteReader()
                                If reader99.HasRows Then
                                    ' Call Read before accessing data.
                                    While reader99.Read()
                                        Console.WriteLine(reader99.GetString(0) & vbTab & reader99.GetString(1) & vbTab & reader99.GetString(2) & vbTab & reader99.GetString(3) & vbTab & reader99.GetString(4))
                                        If Trim(reader99.GetString(0)) = Session("usverr") Or Trim(reader99.GetString(1)) = Session("usverr") Or Trim(reader99.GetString(2)) = Session("usverr") Or Trim(reader99.GetString(3)) = Session("usverr") Or Trim(reader99.GetString(4)) = Session("usverr") Or Trim(reader99.GetString(0)) = Session("aad") Or Trim(reader99.GetString(1)) = Session("aad") Or Trim(reader99.GetString(2)) = Session("aad") Or Trim(reader99.GetString(3)) = Session("aad") Or Trim(reader99.GetString(4)) = Session("aad") Then Session("nfnfg") = CInt(varr1) Else Session("nfnfg") = 0
                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader99.Close()

                                con99.Close()
                            Finally

                                If con99 IsNot Nothing Then
                                    con99.Dispose()
                                End If
                            End Try

                        End If

                        ' Redirects after any of the checks, so the grid code below does not run
                        ' on this request.
                        Response.Redirect("Default.aspx")

                    End If

                End If

            End If

            ' An empty category selection clears nini and reloads the plain page once.
            If DropDownList1.SelectedValue = "" And Session("nini") <> 0 Then
                Session("nini") = 0
                Response.Redirect("Default.aspx")
            End If

            Dim storedFilter As String
            ' filter keeps the status filter across requests. On first loads it is restored into
            ' DropDownList3 only when it is one of the four known values; any other text leaves
            ' the list's current selection.
            storedFilter = Session("filter")
            If IsPostBack = False Then
                If storedFilter = "Все" Or storedFilter = "Не исполненные" Or storedFilter = "На контроле" Or storedFilter = "Исполненные" Then DropDownList3.SelectedValue = storedFilter
            End If

            ' An unset serr compares equal to "" under late binding, so the status filters apply.
            ' Any non-empty serr switches to the text search below and ignores DropDownList3.
            If Session("serr") = "" Then

                ' Whichever status filter applies sets the commands of all three data sources, not
                ' only the visible one's. Each command adds datt and a second date column cast to
                ' date, plus nmm, an integer form of nmestonah.
                If DropDownList3.SelectedValue = "Все" Then

                    ' When ownDocumentsOnly is False, every row of organization @bassa is listed.
                    ' Otherwise a row must have @uusa or @adda in one of pop1 to pop5, which
                    ' mirrors the per-record check used for links.
                    If ownDocumentsOnly = False Then
                        ' nmm is nmestonah cast to INT when ISNUMERIC accepts it and it holds only
                        ' digits, spaces, plus and minus signs. Anything else becomes '', which
                        ' casts to 0. Example: "125" gives 125, while "12/A" and "1.5" give 0. The
                        ' restricted variants add the pop condition used by the per-record checks.
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"

                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                    End If

                End If

                ' This filter keeps rows whose dsnk0 (vx) or datisp0 (is and vnu) is the empty
                ' string. The last filter below selects the exact complement with <>. The filter
                ' between them tests the bit ktr in vx and kon in is and vnu.
                If DropDownList3.SelectedValue = "Не исполненные" Then
                    If ownDocumentsOnly = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    End If
                End If
                If DropDownList3.SelectedValue = "На контроле" Then
                    If ownDocumentsOnly = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    End If
                End If
                If DropDownList3.SelectedValue = "Исполненные" Then
                    If ownDocumentsOnly = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    End If
                End If

            Else

                ' Search mode matches @serch as a substring of many text columns with LIKE, and
                ' each table has its own column list. The columns are joined by OR, so a row
                ' matches when any one column contains the text. The restricted variant also
                ' requires the pop condition.
                If ownDocumentsOnly = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') ORDER BY nomis DESC"

                Else
                    SqlDataSource1.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dkk0 AS date) AS dkk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                    SqlDataSource2.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand = "SELECT *, CAST(datt0 AS date) AS datt, CAST(dsk0 AS date) AS dsk, CAST((case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then nmestonah else '' end) AS INT) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                End If

            End If

        Else

            ' When the user is not logged in, the session names are set to a placeholder and the
            ' login panels are shown. ownDocumentsOnly stays True and the pre and pos strings stay
            ' empty. The code below still sets the sort expressions and binds a grid if a category
            ' is selected.
            Page.Title = "Вход не выполнен"
            Session("uus") = "не задан"
            Session("aab") = "не задан"
            Session("aad") = "не задан"
            Panel1.Visible = True
            Panel10.Visible = True
            Panel2.Visible = False

        End If
        ' Chooses the sort of each grid's second column. With pre1 and pos1 both blank, GridView1
        ' sorts by the numeric nmm, so "9" sorts before "10". Otherwise it sorts by the nmestonah
        ' text, where "10" sorts before "9". GridView2 uses pre2 and pos2, and GridView3 uses pre3
        ' and pos3.
        If Len(Trim(con)) = 0 And Len(Trim(str0)) = 0 Then
            GridView1.Columns(1).SortExpression = "nmm"
        Else
            GridView1.Columns(1).SortExpression = "nmestonah"
        End If
        If Len(Trim(con1)) = 0 And Len(Trim(str1)) = 0 Then
            GridView2.Columns(1).SortExpression = "nmm"
        Else
            GridView2.Columns(1).SortExpression = "nmestonah"
        End If
        If Len(Trim(con2)) = 0 And Len(Trim(str2)) = 0 Then
            GridView3.Columns(1).SortExpression = "nmm"
        Else
            GridView3.Columns(1).SortExpression = "nmestonah"
        End If

        ' Only the grid of the selected category is shown and bound. On a first load, a sort
        ' expression longer than one character in sese is reapplied with the direction in dese.
        ' pepe is a 1-based page number, so pepe 3 sets PageIndex 2, and an unset pepe compares as
        ' 0 and keeps the first page.
        If DropDownList1.SelectedValue = "Входящие" Then
            GridView1.Visible = True
            GridView2.Visible = False
            GridView3.Visible = False

            If IsPostBack = False Then

                If Len(Session("sese")) > 1 Then
                    GridView1.Sort(Session("sese"), Session("dese"))

                End If

                If Session("pepe") > 0 Then
                    GridView1.PageIndex = Session("pepe") - 1
                End If
            End If
            ' DataBind runs on every request that reaches here, so the grid uses the SelectCommand
            ' set above each time.
            GridView1.DataBind()

        End If

        ' The same steps for GridView2 as for the incoming grid, with the same session sort and
        ' page keys.
        If DropDownList1.SelectedValue = "Исходящие" Then
            GridView1.Visible = False
            GridView2.Visible = True
            GridView3.Visible = False
            If IsPostBack = False Then

                If Len(Session("sese")) > 1 Then
                    GridView2.Sort(Session("sese"), Session("dese"))

                End If

                If Session("pepe") > 0 Then
                    GridView2.PageIndex = Session("pepe") - 1
                End If
            End If
            GridView2.DataBind()
        End If

        ' The same steps for GridView3, again sharing sese, dese and pepe with the other grids.
        If DropDownList1.SelectedValue = "Внутренние" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = True
            If IsPostBack = False Then

                If Len(Session("sese")) > 1 Then
                    GridView3.Sort(Session("sese"), Session("dese"))

                End If

                If Session("pepe") > 0 Then
                    GridView3.PageIndex = Session("pepe") - 1
                End If
            End If
            GridView3.DataBind()
        End If
        ' With no category selected, all three grids are hidden. When nini was non-zero, the check
        ' above has already redirected before this point.
        If DropDownList1.SelectedValue = "" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = False
        End If
    End Sub

End Class
