' On each timer tick, clears and refills two debug grids. One lists each equipment host followed
' by its devices, the other lists connections. Each shared collection is read inside its own
' SyncLock.
Imports System.Windows.Forms
Imports UCClient

Public Class frmDebug

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        grdDevices.Rows.Clear()

        ' Rows are built while holding the Equipments lock, so code that changes it under the same
        ' lock waits.
        SyncLock Equipments
            For Each eq As EquipmentHost In Equipments.Values
                grdDevices.Rows.Add("Equipment", eq.Config.Id, eq.Config.Value("ClassType"), eq.Config.Value("PbxType"), eq.Config.Value("Name"), eq.Config.Value("State"), "", "", "", eq.Config.DebugOutput)
                ' Device rows come from the Clone result, and a Nothing result leaves the
                ' equipment row without device rows.
                Dim xDevices As UCClient.dbPacket = eq.Devices.Packet.Clone
                If xDevices IsNot Nothing Then
                    For Each d As dbPacket In xDevices.SubPackets
                        ' The blank first cell marks a device row under the equipment row above
                        ' it.
                        grdDevices.Rows.Add("", d.Id, d.Value("ClassType"), d.Value("ShortName"), d.Value("Name"), d.Value("State"), d.Value("ForwardState"), d.Value("DndState") & "/" & d.Value("MessageState"), d.Value("AgentState"), d.DebugOutput)
                    Next
                End If

            Next
        End SyncLock

        grdConns.Rows.Clear()

        SyncLock Connections_Lock
            For Each c As Connection In Connections.Values
                ' Nothing entries in Connections are skipped, not shown as empty rows.
                If (c IsNot Nothing) Then
                    grdConns.Rows.Add(c.Id, c.Value("Connection"), c.Value("Call"), c.Value("Device") & ": " & c.Value("DeviceId"), c.Value("CallerTel") & "/" & c.Value("CallerName"), c.Value("CalledTel") & "/" & c.Value("CalledName"), c.Value("State"), c.Value("Trunk"), c.DebugOutput)
                End If
            Next
        End SyncLock

    End Sub

    Private Sub frmDebug_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' This runs on any close of the form, whether by the user or by code.
        Quit()
    End Sub
End Class
