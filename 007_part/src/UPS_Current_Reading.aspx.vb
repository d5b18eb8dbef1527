' Shows current readings for nodes of device type WBC with unit A in a grouping grid, and colors a
' page button by whether any of those nodes has an excursion flag set. On every request, Page_Load
' runs UpdateAlarmStatus, which uses GetUPSNodeList to get the node IDs and then queries the
' excursion table with one parameter per ID. While the grid renders, QueryCellStyleInfo colors
' each record cell by timestamp age and control-limit flags, using a per-node sample rate to
' decide staleness. Export_Button_Click re-runs the grid's data source query and streams the rows
' as a tab-separated download.
Imports System.Configuration
Imports System.Web
Imports System.Data.sqlClient
Imports System.EventArgs
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports System.Diagnostics.EventLog
Imports Syncfusion.GridHelperClasses


Partial Class UPS_Current_Reading
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Silence window in seconds, reset for each record cell in QueryCellStyleInfo; it is kept as a
    ''' field, so its value only matters within one call.
    ''' </summary>
    Private POT As Integer = 0
    ''' <summary>
    ''' Multiplier on a node's sample rate, so a node counts as not reporting after four missed
    ''' sample periods.
    ''' </summary>
    Private NodeSampleIntervalCount As Integer = 4
    Private globalObject As New CGlobal
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString()
    Private ModuleName As String = "Default_UPS_Current.aspx.vb"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            GridGroupingControl_WBC.TableDescriptor.Columns.GetColumnDescriptor("Timestamp").Appearance.AnyCell.Format = "MM/dd/yyyy HH:mm:ss"
        End If
        ' Runs on postbacks too, so the button color is rebuilt from the database on every
        ' request, not only on first load.
        UpdateAlarmStatus()

    End Sub

    Private Sub UpdateAlarmStatus()


        Dim sqlstring As String = ""
        Dim sqlstring2 As String = ""

        Try

            Dim noslist As String = GetUPSNodeList()

            ' An empty list skips the query entirely and shows the normal (lime) state; on an
            ' exception the button keeps whatever it already had.
            If noslist = "" Then
                Me.Button1.BackColor = Color.Lime
                Me.Button1.Text = "Alarm Status"
                Exit Sub

            End If

            ' Each ID gets its own placeholder, e.g. "3,7,12" becomes "IN (@node0,@node1,@node2)",
            ' so the values are bound as parameters and never pasted into the SQL text.
            Dim nodeIds As String() = noslist.Split(","c)
            Dim paramNames As New List(Of String)
            For n As Integer = 0 To nodeIds.Length - 1
                paramNames.Add("@node" & n)
            Next

            sqlstring = "SELECT * FROM WTRUPSCurrentExcursionDetect where NodeID in (" & String.Join(",", paramNames) & ")"
            Using sqlcon As New SqlClient.SqlConnection(ConnectionString)

                sqlcon.Open()
                Dim sqlcomqd As New SqlClient.SqlCommand(sqlstring, sqlcon)
                For n As Integer = 0 To nodeIds.Length - 1
                    sqlcomqd.Parameters.AddWithValue(paramNames(n), nodeIds(n))
                Next

                Dim sqlreadernode As SqlClient.SqlDataReader = sqlcomqd.ExecuteReader()
                Dim xnode As Integer = 0

                Dim Seismic_Alarm_Status As Boolean = False
                Dim AlarmtoClear As Boolean = False
                Dim XObject As String = ""

                While sqlreadernode.Read()

                    xnode = CType(sqlreadernode(0), Integer)

                    ' Column 1 is compared to the exact string "TRUE"; any other value, including
                    ' "true" or "1", counts as no alarm.
                    If sqlreadernode(1) = "TRUE" Then
                        Seismic_Alarm_Status = True
                    Else
                        Seismic_Alarm_Status = False
                    End If

                    If Seismic_Alarm_Status = True Then
                        AlarmtoClear = True
                        ' One alarmed node is enough to turn the button red, so reading stops at
                        ' the first match.
                        Exit While
                    End If

                End While

                If AlarmtoClear = True Then
                    Me.Button1.BackColor = Color.Red
                    Me.Button1.Text = "Alarm Status"
                Else
                    Me.Button1.BackColor = Color.Lime
                    Me.Button1.Text = "Alarm Status"
                End If

                sqlcon.Close()

            End Using

        Catch ex As Exception

            globalObject.Log("UpdateAlarmStatus() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

    End Sub

    Protected Sub GridGroupingControl_WBC_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WBC.QueryCellStyleInfo

        ' Header cells are only centered; record cells are colored below, and other cell types
        ' keep their default style.
        If e.TableCellIdentity.TableCellType = GridTableCellType.ColumnHeaderCell Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Center
            e.Handled = True
        End If

        If (e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell) Then

            Dim record As Syncfusion.Grouping.Record = e.TableCellIdentity.DisplayElement.ParentRecord
            Dim NodeID As String = record.GetValue("NodeID").ToString()
            Dim notreporting As Boolean = False
            Dim sampleRate As Integer = 0
            Dim datetime_ofCurrentValue As Date
            Dim lastSampleAttemptTime As Date

            ' If sampleRate comes back 0, POT is 0 and the staleness check is skipped, so the node
            ' can never show as not reporting.
            globalObject.GetNodeSampleRate(CType(NodeID, Integer), sampleRate)

            POT = sampleRate * NodeSampleIntervalCount

            If POT <> 0 Then

                lastSampleAttemptTime = Now()
                ' Threshold is now minus POT; e.g. sampleRate 15 gives POT 60, so a reading older
                ' than 60 seconds marks the node as not reporting.
                lastSampleAttemptTime = Now.AddSeconds(-(POT))

                If record.GetValue("Timestamp").ToString() <> "" Then
                    datetime_ofCurrentValue = record.GetValue("Timestamp").ToString()
                End If
                ' With an empty timestamp the date stays at its default minimum and tests as
                ' stale, but the gray branch below takes precedence anyway.
                If datetime_ofCurrentValue <= lastSampleAttemptTime Then
                    notreporting = True
                End If

            End If

            ' The order sets precedence: no reading (gray), then stale (light blue), then below or
            ' above a control limit (peach); a row matching none keeps the grid's default color.
            If record.GetValue("Timestamp").ToString() = "" Then
                e.Style.BackColor = Color.LightGray
            ElseIf notreporting = True Then
                e.Style.BackColor = Color.LightBlue
            ElseIf record.GetValue("Below_LCL").ToString() = "TRUE" Then
                e.Style.BackColor = Color.PeachPuff
            ElseIf record.GetValue("Above_UCL").ToString() = "TRUE" Then
                e.Style.BackColor = Color.PeachPuff
            End If
        End If

        ' Marks every queried cell as handled, not only header and record cells.
        e.Handled = True

    End Sub

    Private Function GetUPSNodeList() As String
        Dim sqlstring As String = ""
        Dim NodeList As String = ""

        Try

            sqlstring = "select NodeID from nodesettings where (DeviceDetail='WBC' and Units='A')"
            Using sqlcon As New SqlClient.SqlConnection(ConnectionString)

                sqlcon.Open()
                Dim sqlcomqd As New SqlClient.SqlCommand(sqlstring, sqlcon)

                Dim sqlreadernode As SqlClient.SqlDataReader = sqlcomqd.ExecuteReader()
                Dim xnode As Integer = 0

                While sqlreadernode.Read()

                    ' Both branches append the ID plus a trailing comma, building e.g. "3,7,12,".
                    If NodeList <> "" Then
                        NodeList = NodeList & sqlreadernode(0) & ","
                    Else
                        NodeList = sqlreadernode(0) & ","
                    End If

                End While

                sqlcon.Close()

            End Using

        Catch ex As Exception

            globalObject.Log("UpdateAlarmStatus() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
        ' Strips the final comma, giving "3,7,12"; after an exception the IDs read so far are
        ' still returned.
        If NodeList <> "" Then NodeList = NodeList.Remove(NodeList.Length - 1)
        Return NodeList

    End Function

    Protected Sub Export_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            ' Runs the same data source query again instead of reading the grid, so the export
            ' reflects the database at click time.
            Dim dataSource As DataTable = CType(SqlDataSource1.Select(DataSourceSelectArguments.Empty), DataView).ToTable()
            Dim current As HttpContext = HttpContext.Current
            Dim response As HttpResponse = current.Response
            response.Clear()
            Dim nFieldCount As Integer = dataSource.Columns.Count
            For i As Integer = 0 To nFieldCount - 1
                ' Header row: column names separated by tabs, with a trailing tab on each line.
                response.Write(dataSource.Columns(i).ToString() + ControlChars.Tab)
            Next

            response.Write(Environment.NewLine)

            For Each row As DataRow In dataSource.Rows
                For j As Integer = 0 To nFieldCount - 1
                    ' Semicolons are removed from every value; tabs inside values are not escaped,
                    ' so such a value would shift the columns after it.
                    response.Write(row(j).ToString().Replace(";", String.Empty) + ControlChars.Tab)
                Next

                response.Write(Environment.NewLine)
            Next
            response.ContentType = "text/csv"
            ' The content is tab-separated text sent as text/csv under an .xls file name.
            response.AppendHeader("Content-Disposition", "attachment; filename=WBCReadings.xls")
            response.Flush() : response.SuppressContent = True : current.ApplicationInstance.CompleteRequest() ' no Response.End: on Mono its abort, caught below, stayed pending
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

End Class
