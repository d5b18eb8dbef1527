'===============================================================================
' THIS FILE IS PART OF A PARTIAL CLASS
'
' No other functional code appears in this file.
'
' All "Shared' functions, variables, and constants appear at the end of the file.
'
'===============================================================================

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            ' CType throws InvalidCastException when the context profile is some other type. When
            ' there is no profile, Nothing is passed through rather than throwing.
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            ' This cast only succeeds when the running application object is of the
            ' Global.ASP.global_asax type. Any other application type throws InvalidCastException
            ' here.
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property


#Region "Constants for unit conversion"

    ''' <summary>
    ''' These are Private Const Decimal values. The D suffix keeps each literal an exact Decimal
    ''' instead of a rounded Double. Being Const, they are fixed at compile time, so changing one
    ''' only takes effect after a rebuild. Every part of this partial class can use them, but no
    ''' other class can.
    ''' </summary>
    Private Const WTR_10V As Decimal = 10.35D
    Private Const WTR_5V As Decimal = 5.16D
    Private Const WTR_20mA As Decimal = 20.64D
    Private Const WTR_OPT1_2 As Decimal = 4.16D

#End Region


End Class
