' Shows node status in a Syncfusion grouping grid inside an update panel. The load events only
' write log entries. All display logic lives in the cell style callback, which the grid raises for
' each cell it renders. That callback centers the header text and replaces the NodeID shown for
' LoRa nodes.
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.ComponentModel
Imports Syncfusion.Grouping

Public Class NodeStatusPage
    Inherits System.Web.UI.Page

    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents GridGroupingControl_Status As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridGroupingControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents NodeStatus As Global.System.Web.UI.WebControls.SqlDataSource

    Private globalObject As New CGlobal()

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", "NodeStatus.aspx.vb")

        If Not Me.Page.IsPostBack Then
        End If

    End Sub

    Protected Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "NodeStatus.aspx.vb")
    End Sub

    Protected Sub GridGroupingControl_Status_QueryCellStyleInfo(ByVal sender As Object, ByVal e As GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_Status.QueryCellStyleInfo

        If e.TableCellIdentity.TableCellType = GridTableCellType.ColumnHeaderCell Then
            DirectCast(e.Style, GridStyleInfo).HorizontalAlignment = GridHorizontalAlignment.Center
            DirectCast(e, SyncfusionHandledEventArgs).Handled = True
        End If

        If e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell Then
            Dim record2 As Record = e.TableCellIdentity.DisplayElement.ParentRecord
            ' Convert.ToString turns a null NodeDetail into an empty string, so such rows skip the
            ' LoRa branch instead of throwing.
            Dim devicedetail As String = Convert.ToString(record2.GetValue("NodeDetail"))

            ' Case-sensitive substring test: a NodeDetail of "LoRa gateway" matches, but "lora
            ' gateway" does not.
            If devicedetail.Contains("LoRa") Then
                Dim NwID As Integer = record2.GetValue("NodeID")
                If e.TableCellIdentity.Column.Name = "NodeID" Then
                    ' Only the NodeID column of a LoRa row gets a new displayed value; the row's
                    ' other columns keep their bound values.
                    DirectCast(e.Style, GridStyleInfo).CellValue = globalObject.GetLoRaNodeID_NewScheme(NwID)
                End If
            End If
        End If


        ' Every cell of any type is marked handled here, not just the header cells handled above.
        DirectCast(e, SyncfusionHandledEventArgs).Handled = True
    End Sub

End Class
