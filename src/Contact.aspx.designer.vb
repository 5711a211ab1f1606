Imports System.Web.UI
Imports System.Web.Profile

Public Class Contact
    Inherits Page

    '''<summary>
    '''Profile property.
    '''</summary>
    Protected ReadOnly Property Profile As DefaultProfile
        Get
            Return CType(Context.Profile, DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance As Global.ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property
End Class
