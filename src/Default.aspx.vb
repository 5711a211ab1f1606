' Declares the server controls and per-request fields of an ASP.NET Web Forms page. Its base is
' System.Web.UI.Page, and it implements IRequiresSessionState, so ASP.NET gives it read-write
' session access and holds the session lock for the whole request. Concurrent requests from one
' session are therefore handled one after another. The declared controls are panels, labels,
' drop-down lists, a text box, buttons, grid views and SqlDataSource controls. Control objects are
' created when the page builds its control tree, not by this class. They are then assigned to the
' matching fields, so each field is Nothing until the tree exists.
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class _Default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Each control field is Protected so the page class ASP.NET generates from the markup, which
    ''' derives from this one, can assign it. The field name must match the control's ID in the
    ''' markup, or the field stays Nothing. WithEvents lets methods in this class attach to the
    ''' control's events with Handles clauses. Assigning a new object to the field moves those
    ''' handlers to the new object.
    ''' </summary>
    Protected WithEvents vers As System.Web.UI.WebControls.Label
    Protected WithEvents Panel10 As System.Web.UI.WebControls.Panel
    Protected WithEvents A1 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents loginLink As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Three drop-down lists, one text box and one button are declared together here. Their
    ''' declaration order says nothing about their position on the rendered page.
    ''' </summary>
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DropDownList3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DropDownList2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button22 As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Each GridView field sits beside a SqlDataSource field, but nothing in these declarations
    ''' links a grid to a data source. GridView12 is next to SqlDataSource13 and GridView4 is next
    ''' to SqlDataSource6, so the numeric suffixes cannot be used to pair them.
    ''' </summary>
    Protected WithEvents SqlDataSource4 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView1 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource1 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView2 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource2 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView3 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource3 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' These 25 labels, from Nomervx through Dop3vx, form one block of read-only display fields.
    ''' Code that fills them sets each label's Text individually, because they are separate fields
    ''' and not a collection.
    ''' </summary>
    Protected WithEvents Nomervx As System.Web.UI.WebControls.Label
    Protected WithEvents Datvx As System.Web.UI.WebControls.Label
    Protected WithEvents Nositvx As System.Web.UI.WebControls.Label
    Protected WithEvents Tipvx As System.Web.UI.WebControls.Label
    Protected WithEvents Otprvx As System.Web.UI.WebControls.Label
    Protected WithEvents Nishvx As System.Web.UI.WebControls.Label
    Protected WithEvents Datishvx As System.Web.UI.WebControls.Label
    Protected WithEvents Polvx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop5vx As System.Web.UI.WebControls.Label
    Protected WithEvents Temavx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop6vx As System.Web.UI.WebControls.Label
    Protected WithEvents Dapovx As System.Web.UI.WebControls.Label
    Protected WithEvents Dresolvx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop4vx As System.Web.UI.WebControls.Label
    Protected WithEvents Nashinvx As System.Web.UI.WebControls.Label
    Protected WithEvents Nashdatvx As System.Web.UI.WebControls.Label
    Protected WithEvents Dkkvx As System.Web.UI.WebControls.Label
    Protected WithEvents Ktrvx As System.Web.UI.WebControls.Label
    Protected WithEvents Periodvx As System.Web.UI.WebControls.Label
    Protected WithEvents Dsnkvx As System.Web.UI.WebControls.Label
    Protected WithEvents Otmetvx As System.Web.UI.WebControls.Label
    Protected WithEvents Mestonahvx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop1vx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop2vx As System.Web.UI.WebControls.Label
    Protected WithEvents Dop3vx As System.Web.UI.WebControls.Label
    Protected WithEvents GridView12 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource13 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView13 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource14 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Button9 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel7 As System.Web.UI.WebControls.Panel
    Protected WithEvents GridView9 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource10 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button5 As System.Web.UI.WebControls.Button
    Protected WithEvents GridView5 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource5 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button8 As System.Web.UI.WebControls.Button
    Protected WithEvents GridView7 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource8 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel4 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' This second label block has 21 fields, from Nomeris through Dop3is. Its set of names differs
    ''' from the first block, so code written for one block cannot be reused for the other by
    ''' swapping suffixes.
    ''' </summary>
    Protected WithEvents Nomeris As System.Web.UI.WebControls.Label
    Protected WithEvents Datis As System.Web.UI.WebControls.Label
    Protected WithEvents Nomvxis As System.Web.UI.WebControls.Label
    Protected WithEvents Datvxis As System.Web.UI.WebControls.Label
    Protected WithEvents Nositis As System.Web.UI.WebControls.Label
    Protected WithEvents Tipis As System.Web.UI.WebControls.Label
    Protected WithEvents Polis As System.Web.UI.WebControls.Label
    Protected WithEvents Nvxpolis As System.Web.UI.WebControls.Label
    Protected WithEvents Dpolis As System.Web.UI.WebControls.Label
    Protected WithEvents Otpravis As System.Web.UI.WebControls.Label
    Protected WithEvents Ispolis As System.Web.UI.WebControls.Label
    Protected WithEvents Namdokis As System.Web.UI.WebControls.Label
    Protected WithEvents Temais As System.Web.UI.WebControls.Label
    Protected WithEvents Mestonahis As System.Web.UI.WebControls.Label
    Protected WithEvents Dskis As System.Web.UI.WebControls.Label
    Protected WithEvents Konis As System.Web.UI.WebControls.Label
    Protected WithEvents Periodis As System.Web.UI.WebControls.Label
    Protected WithEvents Datispis As System.Web.UI.WebControls.Label
    Protected WithEvents Dop1is As System.Web.UI.WebControls.Label
    Protected WithEvents Dop2is As System.Web.UI.WebControls.Label
    Protected WithEvents Dop3is As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Button10 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel8 As System.Web.UI.WebControls.Panel
    Protected WithEvents GridView10 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource11 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button6 As System.Web.UI.WebControls.Button
    Protected WithEvents GridView4 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource6 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel5 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' This third label block has 19 fields, from Nomervnu through Dop3vn. Its suffixes are not
    ''' uniform, since some names end in vnu and others in vn. Any lookup by name has to use each
    ''' name exactly as declared.
    ''' </summary>
    Protected WithEvents Nomervnu As System.Web.UI.WebControls.Label
    Protected WithEvents Datvnu As System.Web.UI.WebControls.Label
    Protected WithEvents Dopnomvnu As System.Web.UI.WebControls.Label
    Protected WithEvents Tipvnu As System.Web.UI.WebControls.Label
    Protected WithEvents Polvnu As System.Web.UI.WebControls.Label
    Protected WithEvents Rasprvnu As System.Web.UI.WebControls.Label
    Protected WithEvents Otpravvn As System.Web.UI.WebControls.Label
    Protected WithEvents Ispolvn As System.Web.UI.WebControls.Label
    Protected WithEvents Dapovn As System.Web.UI.WebControls.Label
    Protected WithEvents Nositvn As System.Web.UI.WebControls.Label
    Protected WithEvents Temavn As System.Web.UI.WebControls.Label
    Protected WithEvents Mestonahvn As System.Web.UI.WebControls.Label
    Protected WithEvents Dskvn As System.Web.UI.WebControls.Label
    Protected WithEvents Konvn As System.Web.UI.WebControls.Label
    Protected WithEvents Periodvn As System.Web.UI.WebControls.Label
    Protected WithEvents Datispvn As System.Web.UI.WebControls.Label
    Protected WithEvents Dop1vn As System.Web.UI.WebControls.Label
    Protected WithEvents Dop2vn As System.Web.UI.WebControls.Label
    Protected WithEvents Dop3vn As System.Web.UI.WebControls.Label
    Protected WithEvents GridView14 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource15 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView15 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource16 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Button11 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel9 As System.Web.UI.WebControls.Panel
    Protected WithEvents GridView11 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource12 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button7 As System.Web.UI.WebControls.Button
    Protected WithEvents GridView6 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource7 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents GridView8 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource9 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel6 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Panel2 is the last control field. Any field added after it still needs a matching control ID
    ''' in the markup to be assigned.
    ''' </summary>
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' The three fields below are ordinary Private instance fields, not view state or session
    ''' entries. ASP.NET creates a new page object for every request, including postbacks. Values
    ''' set here last only until the current request ends, and each request starts with Nothing or
    ''' False.
    ''' </summary>
    Dim organisationName As String
    ''' <summary>
    ''' As a Boolean this starts as False on every request, so any True value must be set again
    ''' during that request.
    ''' </summary>
    Dim ownDocumentsOnly As Boolean
    Dim searchtext As String

    ''' <summary>
    ''' The constructor runs before the control tree is built, so every control field above is still
    ''' Nothing while it executes. Code that touches controls cannot be placed here.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
