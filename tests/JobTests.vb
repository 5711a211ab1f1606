''' <summary>
''' Each job as a user runs it on the started site, then the rules it rests on. The rows come from
''' tests/data.sql.
''' </summary>
<Collection("site")>
Public Class JobTests
    ''' <summary>
    ''' The single Site shared by the "site" collection. Only the download theory uses it directly,
    ''' to switch the storage mode in the database file between runs.
    ''' </summary>
    Private ReadOnly site As Site

    ''' <summary>
    ''' xUnit passes in the collection fixture, so every test class in the collection talks to the
    ''' same running server and database file.
    ''' </summary>
    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Each call builds a new Browser with its own cookie container, so tests never share a
    ''' session. The sign-in result is not checked here; callers assert where the browser ended up.
    ''' </summary>
    Private Shared Function SignedIn(name As String, password As String) As Browser
        Dim browser As New Browser()
        browser.SignIn(name, password)
        Return browser
    End Function

    ' ---- sign in ----

    <Theory>
    <InlineData("admin", "123")>
    <InlineData("d'Artagnan", "it's 50%")>
    Public Sub SignInWithRightPasswordLandsOnTheRegister(name As String, password As String)
        ' The login form is posted and the redirect followed, and the register title must carry
        ' the name exactly as typed. The second row sends quotes and a percent sign through both
        ' fields.
        Dim browser = SignedIn(name, password)
        Assert.Equal("/Default.aspx", browser.Url.AbsolutePath)
        Assert.Equal("Пользователь " & name, browser.Title())
    End Sub

    ''' <summary>
    ''' Every failing case lands back on the login page with the same message, whether the password
    ''' is wrong, holds a quote, the name is unknown or the account lacks web access, so the message
    ''' never says which.
    ''' </summary>
    <Theory>
    <InlineData("admin", "wrong")>
    <InlineData("admin", "1'23")>
    <InlineData("nobody", "123")>
    <InlineData("petrov", "pw")>
    Public Sub SignInIsRefusedForWrongPasswordUnknownNameOrNoWebAccess(name As String, password As String)
        Dim browser = SignedIn(name, password)
        Assert.Equal("/Account/Login.aspx", browser.Url.AbsolutePath)
        Assert.Equal("Неправильные имя пользователя или пароль!", browser.Text("Label1"))
    End Sub

    ' ---- signed-out home ----

    <Fact>
    Public Sub SignedOutHomeOffersTheSignInLinkAndNoList()
        ' This browser never signs in, so its session has no user.
        Dim browser As New Browser()
        browser.Get("Default.aspx")
        Assert.Equal("Вход не выполнен", browser.Title())
        Assert.Contains("href=""Account/Login.aspx""", browser.Page)
        Assert.DoesNotContain("GridView1", browser.Page)
    End Sub

    ' ---- register list ----

    <Fact>
    Public Sub RegisterListsTheOrganisationsRecords()
        Dim browser = SignedIn("admin", "123")
        Assert.Equal("Регистрация документов организации 4.3 версия MS SQL (Web клиент)", browser.Text("vers"))
        ' RecordIds keeps page order, so this pins both the newest-first order and a first page of
        ' ten rows out of twelve.
        Assert.Equal({12, 11, 10, 9, 8, 7, 6, 5, 4, 3}, browser.RecordIds())
    End Sub

    <Fact>
    Public Sub UserWithVivSeesOnlyRecordsNamingHimOrHisDepartment()
        ' Three rows instead of twelve: the list is narrowed for this account.
        Assert.Equal({3, 2, 1}, SignedIn("ivanov", "pw").RecordIds())
    End Sub

    <Fact>
    Public Sub CategoryWithoutItsRightIsNotOffered()
        ' Categories are checked by their option values, and the one the account has no right to
        ' must be missing from the markup.
        Dim browser = SignedIn("sidorov", "pw")
        Assert.Contains("value=""Входящие""", browser.Page)
        Assert.Contains("value=""Внутренние""", browser.Page)
        Assert.DoesNotContain("value=""Исходящие""", browser.Page)
    End Sub

    ' ---- switch register, switch organisation, status filter ----

    <Fact>
    Public Sub SwitchingRegisterShowsItsGrid()
        ' Choose posts DropDownList1 as __EVENTTARGET, the way the list's own postback does. Each
        ' register renders its own grid id, and the incoming grid must be gone once another
        ' register is chosen.
        Dim browser = SignedIn("admin", "123")
        browser.Choose("DropDownList1", "Исходящие")
        Assert.Contains("id=""GridView2""", browser.Page)
        Assert.Contains("Министерство", browser.Page)
        browser.Choose("DropDownList1", "Внутренние")
        Assert.Contains("id=""GridView3""", browser.Page)
        Assert.Contains("Служебная записка", browser.Page)
        Assert.DoesNotContain("id=""GridView1""", browser.Page)
    End Sub

    <Fact>
    Public Sub SwitchingOrganisationListsItsRecords()
        Dim browser = SignedIn("admin", "123")
        ' The second organisation shows only its own record, 13.
        browser.Choose("DropDownList2", "Филиал")
        Assert.Equal({13}, browser.RecordIds())
    End Sub

    <Fact>
    Public Sub StatusFilterSelectsTheRecordsAndIsKeptForTheNextLoad()
        Dim browser = SignedIn("admin", "123")
        ' Executed and not-executed split records 1 to 12 between them, while "on control" cuts
        ' across both, giving 7 and 1.
        browser.Choose("DropDownList3", "Не исполненные")
        Assert.Equal({6, 5, 4, 3, 2, 1}, browser.RecordIds())
        browser.Choose("DropDownList3", "На контроле")
        Assert.Equal({7, 1}, browser.RecordIds())
        browser.Choose("DropDownList3", "Исполненные")
        Assert.Equal({12, 11, 10, 9, 8, 7}, browser.RecordIds())
        ' A plain GET carries no form fields, yet the executed subset is still shown, so the
        ' filter is held between requests outside the posted form.
        browser.Get("Default.aspx")
        Assert.Equal({12, 11, 10, 9, 8, 7}, browser.RecordIds())
        browser.Choose("DropDownList3", "Все")
        ' Only the count is checked: "All" returns the first page of ten.
        Assert.Equal(10, browser.RecordIds().Count)
    End Sub

    ' ---- search ----

    <Theory>
    <InlineData("ромашка", 4)>
    <InlineData("Дог'ово--р", 5)>
    <InlineData("нет такого", 0)>
    Public Sub SearchFindsTheCleanedTextInAnyListedColumn(text As String, expected As Integer)
        ' The button is posted with its caption so the server raises its click. TextBox1 on this
        ' page is the search box, not the login field.
        Dim browser = SignedIn("admin", "123")
        browser.Post("TextBox1=" & text, "Button22=Найти")
        ' An expected value of 0 becomes an empty array. Example: the second row still finds
        ' record 5 although a quote and dashes are embedded in the word.
        Assert.Equal(If(expected = 0, New Integer() {}, {expected}), browser.RecordIds())
    End Sub

    ' ---- sort and page ----

    <Fact>
    Public Sub SortAndPageComeBackOnTheNextLoad()
        Dim browser = SignedIn("admin", "123")
        ' Posting the grid as event target with "Sort$nmm" acts like clicking the header whose
        ' sort expression is nmm, which puts record 1 first.
        browser.Post("__EVENTTARGET=GridView1", "__EVENTARGUMENT=Sort$nmm")
        Assert.Equal(1, browser.RecordIds()(0))
        ' With twelve records sorted ascending, page 2 holds only 11 and 12.
        browser.Post("__EVENTTARGET=GridView1", "__EVENTARGUMENT=Page$2")
        Assert.Equal({11, 12}, browser.RecordIds())
        ' A fresh GET shows the same page in the same order, so sort and page are both remembered.
        browser.Get("Default.aspx")
        Assert.Equal({11, 12}, browser.RecordIds())
    End Sub

    <Fact>
    Public Sub NumberColumnSortsAsTextWhenTheOrganisationHasAPrefix()
        Dim browser = SignedIn("admin", "123")
        ' The number column's sort key is read from the header link: nmm for the first
        ' organisation, and nmestonah after the switch, checked on a fresh load.
        Assert.Contains("Sort$nmm", browser.Page)
        browser.Choose("DropDownList2", "Филиал")
        browser.Get("Default.aspx")
        Assert.Contains("Sort$nmestonah", browser.Page)
        Assert.DoesNotContain("Sort$nmm", browser.Page)
    End Sub

    ' ---- open a record ----

    Private Shared Function Opened(browser As Browser, register As String, link As String) As Browser
        ' Order: switch register unless it is the default, open record 1, then follow the link,
        ' all in the same session.
        If register <> "Входящие" Then browser.Choose("DropDownList1", register)
        browser.Get("Default.aspx?id=1")
        If link <> "id=1" Then browser.Get("Default.aspx?" & link)
        Return browser
    End Function

    <Fact>
    Public Sub OpeningARecordShowsItsPanelInEachRegister()
        ' Each register gets a new signed-in browser so an earlier register choice does not carry
        ' over. An open record shows its panel and no record links.
        Dim browser = Opened(SignedIn("admin", "123"), "Входящие", "id=1")
        Assert.Equal("Тема 1", browser.Text("Temavx"))
        Assert.Equal("Да", browser.Text("Ktrvx"))
        Assert.Equal("Ежемесячно", browser.Text("Periodvx"))
        Assert.Empty(browser.RecordIds())
        browser = Opened(SignedIn("admin", "123"), "Исходящие", "id=1")
        Assert.Equal("Министерство, Мэрия", browser.Text("Polis"))
        Assert.Equal("Нет", browser.Text("Konis"))
        Assert.Equal("Ежеквартально", browser.Text("Periodis"))
        browser = Opened(SignedIn("admin", "123"), "Внутренние", "id=1")
        Assert.Equal("Бухгалтерия", browser.Text("Polvnu"))
        Assert.Equal("Всем", browser.Text("Rasprvnu"))
        Assert.Equal("Ежегодно", browser.Text("Periodvn"))
    End Sub

    <Fact>
    Public Sub UserWithVivOpensOnlyRecordsNamingHimOrHisDepartment()
        Dim browser = SignedIn("ivanov", "pw")
        ' Record 4 is outside this account's rows, so its panel label is absent and the allowed
        ' list comes back. Record 3 then opens normally.
        browser.Get("Default.aspx?id=4")
        Assert.Null(browser.Text("Nomervx"))
        Assert.Equal({3, 2, 1}, browser.RecordIds())
        browser.Get("Default.aspx?id=3")
        Assert.Equal("3", browser.Text("Nomervx"))
    End Sub

    ' ---- pick an attached file ----

    <Theory>
    <InlineData("if=1", "Button8", "photo1.jpg")>
    <InlineData("ip=1", "Button3", "pril1.pdf")>
    <InlineData("ig=1", "Button5", "extra1.png")>
    Public Sub FileLinkShowsItsOpenButton(link As String, button As String, name As String)
        ' Each link kind (if, ip, ig) brings up a different open button captioned with the stored
        ' file name.
        Dim browser = Opened(SignedIn("admin", "123"), "Входящие", link)
        Assert.Equal("Открыть файл " & name, browser.Button(button))
    End Sub

    <Fact>
    Public Sub LinkToAnotherUsersFileShowsNoButton()
        ' File 2 gives no button here. The same browser then reaches file 1, so the refusal does
        ' not end the session.
        Dim browser = Opened(SignedIn("ivanov", "pw"), "Входящие", "if=2")
        Assert.Null(browser.Button("Button8"))
        browser.Get("Default.aspx?if=1")
        Assert.Equal("Открыть файл photo1.jpg", browser.Button("Button8"))
    End Sub

    ' ---- download a file ----

    Public Shared ReadOnly Downloads As New TheoryData(Of String, String, String, String, String, String) From {
        {"Входящие", "if=1", "Button8", "photo1.jpg", "010203", "F101"},
        {"Входящие", "ip=1", "Button3", "pril1.pdf", "1112", "F104"},
        {"Входящие", "ig=1", "Button5", "extra1.png", "2122", "F106"},
        {"Входящие", "id=1", "Button9", "scan.pdf", "A1A2", "F109"},
        {"Исходящие", "if=1", "Button1", "isfile.pdf", "3132", "F102"},
        {"Исходящие", "ig=1", "Button6", "isextra.png", "4142", "F107"},
        {"Исходящие", "id=1", "Button10", "out.doc", "B1B2", "F10A"},
        {"Внутренние", "if=1", "Button2", "vnfile.pdf", "5152", "F103"},
        {"Внутренние", "ip=1", "Button4", "vnpril.pdf", "6162", "F105"},
        {"Внутренние", "ig=1", "Button7", "vnextra.png", "7172", "F108"},
        {"Внутренние", "id=1", "Button11", "memo.txt", "C1C2", "F10B"},
        {"Входящие", "if=4", "Button8", "Отчёт за май, 2024.jpg", "0304", "F111"},
        {"Входящие", "ip=2", "Button3", "Приложение 1; копия.pdf", "1314", "F112"},
        {"Внутренние", "id=3", "Button11", "Служебная записка, копия.txt", "C3C4", "F113"}}

    ''' <summary>
    ''' Row columns: register, link, button, file name sent in filename*, hex of the bytes in the
    ''' row's column, and hex of the bytes in the file table. The last rows use Cyrillic, commas and
    ''' semicolons in names.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Downloads))>
    Public Sub DownloadSendsTheStoredBytesInBothStorageModes(register As String, link As String, button As String, name As String, column As String, fileTable As String)
        ' Each row runs in both modes. Finally restores column mode so a failed assertion cannot
        ' leave later tests reading the other store.
        For Each stream In {False, True}
            site.SetFileStream(stream)
            Try
                Dim browser = Opened(SignedIn("admin", "123"), register, link)
                ' The button is posted with its own caption as its value, as a browser submits it.
                browser.Post(button & "=" & browser.Button(button))
                Assert.Equal("attachment", browser.Last.Content.Headers.ContentDisposition.DispositionType)
                Assert.Equal(name, browser.Last.Content.Headers.ContentDisposition.FileNameStar)
                ' The expected hex is chosen by mode. ToHexString yields uppercase, matching the
                ' data above.
                Assert.Equal(If(stream, fileTable, column), Convert.ToHexString(browser.Body))
            Finally
                site.SetFileStream(False)
            End Try
        Next
    End Sub

    <Theory>
    <InlineData("Входящие", "ip=1", "Button3")>
    <InlineData("Входящие", "if=1", "Button8")>
    <InlineData("Внутренние", "id=1", "Button11")>
    Public Sub DownloadAfterTheSessionEndedShowsTheSignedOutPage(register As String, link As String, button As String)
        Dim page = Opened(SignedIn("admin", "123"), register, link)
        ' A new Browser has no cookies but reuses the old page and URL, so the form posts back
        ' without the session. The answer is a 200 signed-out page, not a file.
        Dim browser As New Browser With {.Page = page.Page, .Url = page.Url}
        browser.Post(button & "=" & page.Button(button))
        Assert.Equal(HttpStatusCode.OK, browser.Last.StatusCode)
        Assert.Equal("Вход не выполнен", browser.Title())
    End Sub

    <Fact>
    Public Sub FileRowWithoutBytesLeavesThePageAsItWas()
        ' Link if=3 names a row with no bytes. Posting its button returns HTML with the button
        ' still there, not an empty download.
        Dim browser = Opened(SignedIn("admin", "123"), "Входящие", "if=3")
        browser.Post("Button8=" & browser.Button("Button8"))
        Assert.Equal("text/html", browser.Last.Content.Headers.ContentType.MediaType)
        Assert.Equal("Открыть файл empty.jpg", browser.Button("Button8"))
    End Sub

    ' ---- contact page ----

    <Fact>
    Public Sub ContactPageOpens()
        ' This request is signed out. Site also polls this page to decide that the server is up.
        Dim browser As New Browser()
        browser.Get("Contact.aspx")
        Assert.Equal(HttpStatusCode.OK, browser.Last.StatusCode)
        Assert.Contains("Контакты", browser.Page)
    End Sub
End Class
