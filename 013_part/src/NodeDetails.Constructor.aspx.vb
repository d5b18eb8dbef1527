' Holds the NodeDetails page's instance fields and an empty constructor, so each new page object
' starts with these defaults.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Uri
Imports System.Web

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Both flags start False for every new page instance.
    ''' </summary>
    Dim updateNodeID As Boolean = False
    Dim WSTMNewAlarmProfile As Boolean = False
    Dim CurrentGainConstant As Double = 1

    Public Sub New()
    End Sub

End Class
