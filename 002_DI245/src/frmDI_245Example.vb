' Runs a WinForms front end for one DI-245 data acquisition device. On load it connects to the
' first discovered device and ends the program unless that device reports model DI-245. Four radio
' buttons share one combo box, and each channel's chosen text (a thermocouple letter, a numeric
' range, or Off) is kept in ChannelConfig. Start applies these settings to channels 0 to 3 and the
' digital input channel 8, sets the rate and starts acquisition. Each NewData event reads the
' interleaved scaled values and adds one comma-separated line per scan to the output list,
' switching to the UI thread when needed.
Imports Pribero.Simple


Public Class frmDI_245Example
    Private PriberoDeviceArray() As PriberoDevice
    Private WithEvents DI_245 As PriberoDevice

    Private CollectedData(11) As Double
    ''' <summary>
    ''' Combo text saved for each of the four analog channels, read by btnStart_Click; each starts
    ''' as "1" on load.
    ''' </summary>
    Private ChannelConfig(3) As String

    ''' <summary>
    ''' Lets UpdateList call itself again through Invoke on the form's thread.
    ''' </summary>
    Private Delegate Sub UpdateListDelegate(ByVal ResponseString As String)

    Private Sub frmDI_245Example_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        PriberoDeviceArray = Pribero.Simple.Discovery.DiscoverAllDevices()

        If PriberoDeviceArray.Length = 0 Then
            MessageBox.Show("No compatible PRIBERO Instruments devices found.", "Missing PRIBERO Instruments hardware", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        Else
            ' Only the first discovered device is used; End stops the whole application when none
            ' is found.
            DI_245 = PriberoDeviceArray(0)
            DI_245.Connect()
        End If

        lblModel.Text = DI_245.Model
        lblSerial.Text = DI_245.SerialNumber
        lblPort.Text = DI_245.ComPort

        If DI_245.Model <> "DI-245" Then
            MessageBox.Show("This program works only with PRIBERO Instruments model DI-245", "Incompatible Device (" & DI_245.Model & ")", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        For idx = 0 To 3
            ChannelConfig(idx) = "1"
        Next
        ' Setting SelectedIndex raises SelectedIndexChanged, which copies the item's text into the
        ' slot of whichever channel radio button is checked.
        cbChannelConfig.SelectedIndex = 15

        ' The handler is attached last, so no data is read before the form is configured.
        AddHandler DI_245.NewData, AddressOf GetDI245Data
    End Sub

    Private Sub GetDI245Data()
        'The DI_245.ChannelsEnabled variable is incremented as Channels get enabled
        'Once the necessary scans have been collected from the DI-245
        'This loop cycles once for each channel that is enabled
        Dim NumAvailableScans As Integer = DI_245.NumberOfScansAvailable
        Dim num_channels As Int16 = DI_245.NumberOfChannelsEnabled
        ' Holds every available scan for every enabled channel, for example 5 scans with 3
        ' channels gives 15 values; with no scans available the array is empty.
        Dim collected_data(NumAvailableScans * num_channels - 1) As Double
        Dim str As String = ""

        DI_245.GetInterleavedScaledData(collected_data, 0, NumAvailableScans)

        'Collect the data for each Channel
        For idx = 0 To NumAvailableScans - 1
            For num As Int16 = 0 To num_channels - 1
                ' Values are interleaved by scan, so with 3 channels the reading for scan 2,
                ' channel 1 sits at index 1 + 2 * 3 = 7.
                str = str & collected_data(num + idx * num_channels).ToString("F3")
                If num <> num_channels - 1 Then str = str & ", "
            Next

            UpdateList(str & vbCrLf)
            str = ""
        Next
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Dim trange As New Pribero.Channels.Range(Of Double)

        btnStart.Enabled = False
        btnStop.Enabled = True
        gbChannelConfig.Enabled = False
        cbSampleRate.Enabled = False
        lbOutput.Items.Clear()
        lblSamplingRate.Text = ""

        For idx = 0 To 3
            ' Each channel is first reset to thermocouple and disabled, so earlier settings do not
            ' carry over; only channels not set to Off are enabled again below.
            DI_245.ChangeChannelType(idx, ChannelType.AnalogTC)
            DI_245.ChannelArray(idx).Enabled = False

            ' Select Case True takes the first case whose test is true, matching a thermocouple
            ' type by the first letter of the saved text.
            Select Case True
                Case ChannelConfig(idx).StartsWith("J")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.J
                Case ChannelConfig(idx).StartsWith("K")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.K
                Case ChannelConfig(idx).StartsWith("T")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.T
                Case ChannelConfig(idx).StartsWith("B")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.B
                Case ChannelConfig(idx).StartsWith("R")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.R
                Case ChannelConfig(idx).StartsWith("S")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.S
                Case ChannelConfig(idx).StartsWith("E")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.E
                Case ChannelConfig(idx).StartsWith("N")
                    DI_245.ChannelArray(idx).TCType = TCTypeName.N
                ' Off leaves the channel as a disabled thermocouple.
                Case ChannelConfig(idx) = "Off"
                Case Else
                    ' Any other text is converted to a number and used as the maximum of a plain
                    ' analog range, for example "1" gives a maximum of 1.
                    trange.Maximum = ChannelConfig(idx)

                    DI_245.ChangeChannelType(idx, ChannelType.Analog)
                    DI_245.ChannelArray(idx).InputRange = trange
            End Select

            If ChannelConfig(idx) <> "Off" Then
                DI_245.ChannelArray(idx).Enabled = True
            End If
        Next

        If cbDigIn.Checked() Then
            ' Channel 8 is the digital input, enabled only when the check box is ticked.
            DI_245.ChannelArray(8).Enabled = True
        Else
            DI_245.ChannelArray(8).Enabled = False
        End If

        ' Val reads the leading number of the text, so "100 Hz" gives 100; the label then shows
        ' the rate as read back from the device.
        DI_245.SampleRatePerChannel = Val(cbSampleRate.Text)
        lblSamplingRate.Text = DI_245.SampleRatePerChannel.ToString("F3")

        DI_245.NewDataMinimum = 1
        DI_245.Start()
    End Sub

    Private Sub cbChannelConfig_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbChannelConfig.SelectedIndexChanged
        ' Stores the combo text in the slot of the checked channel.
        Select Case True
            Case rbChan1.Checked
                ChannelConfig(0) = cbChannelConfig.Text
            Case rbChan2.Checked
                ChannelConfig(1) = cbChannelConfig.Text
            Case rbChan3.Checked
                ChannelConfig(2) = cbChannelConfig.Text
            Case rbChan4.Checked
                ChannelConfig(3) = cbChannelConfig.Text
        End Select
    End Sub

    Private Sub rbChan1_CheckedChanged(sender As Object, e As EventArgs) Handles rbChan1.CheckedChanged
        If rbChan1.Checked = True Then
            ' Shows this channel's saved setting; the text change may raise SelectedIndexChanged,
            ' which writes the same value back.
            cbChannelConfig.Text = ChannelConfig(0)
        End If

    End Sub

    Private Sub rbChan2_CheckedChanged(sender As Object, e As EventArgs) Handles rbChan2.CheckedChanged
        If rbChan2.Checked = True Then
            cbChannelConfig.Text = ChannelConfig(1)
        End If
    End Sub

    Private Sub rbChan3_CheckedChanged(sender As Object, e As EventArgs) Handles rbChan3.CheckedChanged
        If rbChan3.Checked = True Then
            cbChannelConfig.Text = ChannelConfig(2)
        End If
    End Sub

    Private Sub rbChan4_CheckedChanged(sender As Object, e As EventArgs) Handles rbChan4.CheckedChanged
        If rbChan4.Checked = True Then
            cbChannelConfig.Text = ChannelConfig(3)
        End If
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        ' Acquisition stops before the configuration controls are enabled again.
        DI_245.Stop()
        btnStart.Enabled = True
        btnStop.Enabled = False
        gbChannelConfig.Enabled = True
        cbSampleRate.Enabled = True
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        lbOutput.Items.Clear()
    End Sub

    Private Sub UpdateList(ByVal ResponseString As String)
        'This subroutine will display the data in the output list and 
        'invoke itself in a the new GUI thread if an Invoke is required
        If Me.InvokeRequired Then
            ' Invoke waits until the form's thread has added the line.
            Me.Invoke(New UpdateListDelegate(AddressOf UpdateList), New Object() {ResponseString})
        Else
            lbOutput.Items.Add(ResponseString)
        End If
    End Sub

End Class     'Class DI_245Example
