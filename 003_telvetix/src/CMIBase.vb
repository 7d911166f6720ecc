' Runs a caller's action only while the CMI client reports a connection: when the link is down it
' warns the user, makes one reconnect attempt with the given device's address and serial, and
' returns whether the action was run.
Imports CMITech.Client
Imports CModule.Devices.devices_shared
Imports CModule.Devices

Public MustInherit Class CMIBase
    Public Function HandleCMIConnectionStatus(ToExecute As Action, Device As TS_Device) As Boolean
        Dim RET = False
        If CMI_Client.IsConnected() Then
            ToExecute.Invoke()
            RET = True
        Else
            MessageBox.Show("There Seems to be a problem with the connection to the device... attemping to reconnect!", "Connection to device failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' There is one attempt only, and no retry loop; if Connect returns False, ToExecute is
            ' not invoked and the method returns False. An exception thrown by ToExecute is not
            ' caught here.
            If CMI_Client.Connect(Device.addr, Device.Serial, False, True, True, False, -1, False, False, "", "") Then
                ToExecute.Invoke()
                MessageBox.Show("Connection re-established!", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                RET = True
            Else
                MessageBox.Show("Could not reconnect to device!", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                RET = False
            End If
        End If

        Return RET
    End Function

End Class
