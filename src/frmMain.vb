Namespace LJ_ArtNet_Node

    ''' <summary>
    ''' Art-Net node form with four ports. Each port is switched on by a check box and tied to a
    ''' universe number, and every control change is written straight back to My.Settings.
    ''' </summary>
    Public Class frmMain
        Inherits Form

        Friend WithEvents cboIP As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 120, .Top = 8, .Width = 150}
        ''' <summary>
        ''' Index 0 to 3 maps to settings Universe1 to Universe4 and to ChFlags(0) to ChFlags(3).
        ''' </summary>
        Friend chkPort(3) As CheckBox
        Friend numUniverse(3) As NumericUpDown
        Friend WithEvents numInterval As New NumericUpDown With {.Minimum = 1, .Maximum = 1000, .Left = 120, .Top = 156}
        Friend txtLevels As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Left = 8, .Top = 186, .Width = 344, .Height = 106}
        Private WithEvents tmrCycle As New Timer
        ''' <summary>
        ''' Kept parallel to cboIP.Items, so the mask of the chosen address is
        ''' masks(cboIP.SelectedIndex).
        ''' </summary>
        Private masks As New List(Of IPAddress)
        ''' <summary>
        ''' Holds the last DMX payload per port. It stays Nothing until a matching ArtDmx arrives,
        ''' and such ports are left out of txtLevels.
        ''' </summary>
        Private levels(3)() As Byte
        Private udp As New UdpClient With {.EnableBroadcast = True}

        Public Sub New()
            Text = "LJ ArtNet Node"
            ClientSize = New Size(360, 300)
            Controls.Add(New Label With {.Text = "IP address", .Left = 8, .Top = 11})
            Controls.Add(New Label With {.Text = "Interval (ms)", .Left = 8, .Top = 159})
            Controls.AddRange({cboIP, numInterval, txtLevels})
            ' With no stored flags, all four ports start switched on.
            If My.Settings.ChFlags Is Nothing Then My.Settings.ChFlags = {1, 1, 1, 1}
            For i = 0 To 3
                ' Copy of the loop index so each handler lambda keeps its own port number.
                Dim n = i
                chkPort(n) = New CheckBox With {.Text = "Universe " & (n + 1), .Left = 8, .Top = 40 + 28 * n, .Checked = My.Settings.ChFlags(n) <> 0}
                numUniverse(n) = New NumericUpDown With {.Maximum = 32767, .Left = 120, .Top = 40 + 28 * n, .Value = My.Settings("Universe" & (n + 1))}
                AddHandler chkPort(n).CheckedChanged, Sub() My.Settings.ChFlags(n) = If(chkPort(n).Checked, 1, 0)
                AddHandler numUniverse(n).ValueChanged, Sub() My.Settings("Universe" & (n + 1)) = CInt(numUniverse(n).Value)
                Controls.AddRange({chkPort(n), numUniverse(n)})
            Next
            For Each ni In NetworkInterface.GetAllNetworkInterfaces()
                For Each ua In ni.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily = AddressFamily.InterNetwork Then
                        cboIP.Items.Add(ua.Address)
                        masks.Add(ua.IPv4Mask)
                    End If
                Next
            Next
            ' If the stored address isn't in the list, SelectedIndex stays -1 and the next line
            ' picks the first address. Either assignment raises SelectedIndexChanged, which stores
            ' both address and mask.
            cboIP.SelectedItem = My.Settings.IPAddress
            If cboIP.SelectedIndex < 0 Then cboIP.SelectedIndex = 0
            numInterval.Value = My.Settings.Interval
            tmrCycle.Interval = My.Settings.Interval
            ' ReuseAddress must be set before Bind so another socket can share UDP port 6454.
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            udp.Client.Bind(New IPEndPoint(IPAddress.Any, 6454))
            ' Receiving is polled by this timer on the UI thread, so packet handling touches
            ' controls directly.
            tmrCycle.Start()
        End Sub

        Private Sub cboIP_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboIP.SelectedIndexChanged
            My.Settings.IPAddress = cboIP.SelectedItem
            My.Settings.Subnet = masks(cboIP.SelectedIndex)
        End Sub

        Private Sub numInterval_ValueChanged(sender As Object, e As EventArgs) Handles numInterval.ValueChanged
            My.Settings.Interval = numInterval.Value
            tmrCycle.Interval = My.Settings.Interval
        End Sub

        Private Sub tmrCycle_Tick(sender As Object, e As EventArgs) Handles tmrCycle.Tick
            ' Drains every queued datagram each tick, not just one.
            While udp.Available > 0
                Dim b = udp.Receive(Nothing)
                ' Ten bytes are needed to read the opcode, and the header must be "Art-Net"
                ' followed by a null.
                If b.Length < 10 OrElse Encoding.ASCII.GetString(b, 0, 8) <> "Art-Net" & vbNullChar Then Continue While
                ' The opcode is little-endian: bytes 00 50 give &H5000 (ArtDmx), and bytes 00 20
                ' give &H2000 (ArtPoll).
                Dim op = b(8) + 256 * b(9)
                If op = &H5000 AndAlso b.Length >= 18 Then
                    For i = 0 To 3
                        ' The universe is little-endian at bytes 14-15 and the length big-endian
                        ' at 16-17. For example, bytes 44,1,0,4 mean universe 300 with four
                        ' channels from byte 18 on. Every enabled port on that universe takes the
                        ' data, and the other ports keep their old levels.
                        If chkPort(i).Checked AndAlso numUniverse(i).Value = b(14) + 256 * b(15) Then levels(i) = b.Skip(18).Take(b(16) * 256 + b(17)).ToArray()
                    Next
                ElseIf op = &H2000 Then
                    SendPollReply()
                End If
            End While
            Dim s = ""
            For i = 0 To 3
                If levels(i) IsNot Nothing Then s &= "Universe " & numUniverse(i).Value & ": " & String.Join(" ", levels(i)) & vbCrLf
            Next
            ' Assigns only on change so the box isn't reset and redrawn every tick.
            If txtLevels.Text <> s Then txtLevels.Text = s
        End Sub

        Private Sub SendPollReply()
            ' Builds a 239-byte ArtPollReply in which every field not set stays zero.
            Dim r(238) As Byte
            Encoding.ASCII.GetBytes("Art-Net").CopyTo(r, 0)
            ' Opcode &H2100 is stored low byte first, so byte 8 stays 0.
            r(9) = &H21
            Dim ip = My.Settings.IPAddress.GetAddressBytes(), mask = My.Settings.Subnet.GetAddressBytes()
            ip.CopyTo(r, 10)
            ' Port 6454 is &H1936, stored low byte first.
            r(14) = &H36
            r(15) = &H19
            ' NetSwitch takes bits 8-14 and SubSwitch bits 4-7 of Universe1, so &H1230 gives &H12
            ' and 3.
            r(18) = (My.Settings.Universe1 >> 8) And &H7F
            r(19) = (My.Settings.Universe1 >> 4) And &HF
            Encoding.ASCII.GetBytes("LJ ArtNet Node").CopyTo(r, 26)
            ' Reports four ports. Bytes 174-177 mark enabled ports with &H80, and bytes 190-193
            ' hold the low four bits of each port's universe.
            r(173) = 4
            For i = 0 To 3
                r(174 + i) = If(chkPort(i).Checked, &H80, 0)
                r(190 + i) = numUniverse(i).Value And &HF
                ip(i) = ip(i) Or Not mask(i)
            Next
            udp.Send(r, r.Length, New IPEndPoint(New IPAddress(ip), 6454))
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Releases the timer and port 6454 so a later form can bind again.
            tmrCycle.Dispose()
            udp.Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
