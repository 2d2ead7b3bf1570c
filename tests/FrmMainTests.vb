''' <summary>
''' Tests frmMain over real UDP on loopback. Helpers build minimal Art-Net packets, send them to
''' port 6454 and pump the message loop until the form's timer has handled them. The tests check the
''' settings written by control events, which ArtDmx packets reach txtLevels, the layout and
''' broadcast target of the poll reply, and that choices survive a settings save and reload. Each
''' form lives inside Using so its socket closes before the next test.
''' </summary>
Public Class FrmMainTests

    ''' <summary>
    ''' Only the opcode's high byte and the length's low byte are written. So op &amp;H50 means
    ''' &amp;H5000, and payloads must be under 256 bytes.
    ''' </summary>
    Private Shared Function Packet(op As Byte, universe As Integer, ParamArray data As Byte()) As Byte()
        Dim b(17 + data.Length) As Byte
        Text.Encoding.ASCII.GetBytes("Art-Net").CopyTo(b, 0)
        b(9) = op
        b(14) = universe And 255
        b(15) = universe >> 8
        b(17) = data.Length
        data.CopyTo(b, 18)
        Return b
    End Function

    Private Shared Sub Send(b As Byte())
        Using c As New UdpClient
            c.Send(b, b.Length, "127.0.0.1", 6454)
        End Using
    End Sub

    ''' <summary>
    ''' DoEvents lets the form's timer tick. The loop gives up after five seconds and returns the
    ''' final check.
    ''' </summary>
    Private Shared Function Pump(done As Func(Of Boolean)) As Boolean
        Dim t = Now.AddSeconds(5)
        Do Until done() OrElse Now > t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return done()
    End Function

    <Fact>
    Public Sub ChoosingLoopbackStoresItsAddressAndMask()
        ' Cleared first so the assertion shows that the selection handler stored the mask.
        My.Settings.Subnet = Nothing
        Using f As New frmMain
            f.cboIP.SelectedItem = IPAddress.Loopback
        End Using
        Assert.Equal("127.0.0.1", My.Settings.IPAddress.ToString())
        Assert.Equal("255.0.0.0", My.Settings.Subnet.ToString())
    End Sub

    <Fact>
    Public Sub ArtDmxBecomesTheLevelsOfTheMatchingPortThatIsOn()
        Using f As New frmMain
            For i = 0 To 3
                ' Port 1 is off, so the universe-301 packet is ignored, and universe 9 matches no
                ' port. The last two packets fail the header and length checks.
                f.chkPort(i).Checked = i <> 1
                f.numUniverse(i).Value = 300 + i
            Next
            Send(Packet(&H50, 300, 255, 128, 0, 7))
            Send(Packet(&H50, 301, 1))
            Send(Packet(&H50, 9, 2))
            Dim noHeader = Packet(&H50, 300, 3)
            noHeader(0) = 0
            Send(noHeader)
            Send({1, 2, 3})
            Assert.True(Pump(Function() f.txtLevels.Text <> ""))
            Assert.Equal("Universe 300: 255 128 0 7" & vbCrLf, f.txtLevels.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ArtPollIsAnsweredOnTheBroadcastAddress()
        Using f As New frmMain, l As New UdpClient
            f.cboIP.SelectedItem = IPAddress.Loopback
            For i = 0 To 3
                f.chkPort(i).Checked = i <> 2
                f.numUniverse(i).Value = &H1230 + i
            Next
            Send(Packet(&H20, 0).Take(14).ToArray())
            l.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Listens on the loopback broadcast address, where the reply goes for mask 255.0.0.0.
            l.Client.Bind(New IPEndPoint(IPAddress.Parse("127.255.255.255"), 6454))
            Assert.True(Pump(Function() l.Available > 0))
            Dim r = l.Receive(Nothing)
            Assert.Equal(239, r.Length)
            Assert.Equal(New Byte() {0, &H21, 127, 0, 0, 1, &H36, &H19, 0, 0, &H12, 3}, r.Skip(8).Take(12))
            Assert.Equal(New Byte() {&H80, &H80, 0, &H80}, r.Skip(174).Take(4))
            Assert.Equal(New Byte() {0, 1, 2, 3}, r.Skip(190).Take(4))
        End Using
    End Sub

    <Fact>
    Public Sub ChosenAddressAndPortsSurviveSaveAndReload()
        Dim u As Integer, wasOn As Boolean
        Using f As New frmMain
            f.cboIP.SelectedItem = IPAddress.Loopback
            wasOn = f.chkPort(3).Checked
            f.chkPort(3).Checked = Not wasOn
            ' v Mod 100 + 1 is at most 100 and never equals v, so the stored universe really
            ' changes.
            u = f.numUniverse(3).Value Mod 100 + 1
            f.numUniverse(3).Value = u
        End Using
        My.Settings.Save()
        My.Settings.Reload()
        Assert.Equal("127.0.0.1", My.Settings.IPAddress.ToString())
        Assert.Equal("255.0.0.0", My.Settings.Subnet.ToString())
        Assert.Equal(Not wasOn, My.Settings.ChFlags(3) <> 0)
        Assert.Equal(u, My.Settings.Universe4)
    End Sub
End Class
