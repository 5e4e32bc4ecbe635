' Builds the HTML table rows of a Z-Wave device settings page, choosing which settings to show by
' the device's manufacturer ID, product type and product ID. Each block reads one or two
' configuration parameters from the node through gZwave.Get_Configuration_Value. When that read
' succeeds, the block prefills a dropdown or text box with the value, placed beside a named Set
' button. All blocks append to the same StringBuilder, reuse current_parm_val as a scratch value,
' and flip the module-level iTR with Xor 1 after each row so Web_UI.trclass alternates row
' styling.
Partial Module Web_UI_Devices

#Region "ZWave ----------------------------------"

  ''' <summary>
  ''' current_parm_val is ByRef and is overwritten by every read, so the caller is left with the
  ''' last parameter read. post_error affects only the off-delay block. When Rube is True, the reads
  ''' are skipped and reproc stays False, so rows get their Set button but no control; the
  ''' poll-group blocks at the end ignore Rube and always read.
  ''' </summary>
  Public Sub ModDevice_ZWave_ACT_Evolve(ByRef dv As Classes.DeviceClass, ByRef st As Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional Rube As Boolean = False)

    Dim reproc As Boolean
    Dim z As Integer


    ' Both the product ID and the product type must match; a device matching only one of them gets
    ' no off-delay row. The delay is parameter 18.
    If dv.zwave_MFG_Prod_ID = &H3030 And dv.zwave_MFG_Prod_Type = &H4952 Then  '0x3030= 12336, 0x4952 = 18770

      If Rube Then
        reproc = False
      Else
        ' The Boolean result decides whether the dropdown below is rendered; the current_parm_val
        ' passed here is what that dropdown then preselects.
        reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 18, current_parm_val, False)        ' Timer minutes since last motion
      End If

      st.Append("<tr>")
      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 4))
      st.Append("The sensor will send an OFF command when it stops detecting motion. You can adjust the delay with this parameter. The delay is in minutes. Larger delays will increase the time that the detector thinks there is motion.")
      st.Append("<br>Note: Remove and re-insert the batteries in the detector before issuing this command. This keeps the sensor awake for 10 minutes. If the sensor is not awake, the command will be queued and sent when the sensor wakes up (default of every 4 hours).")
      st.Append("</td>")
      st.Append("</tr>" & vbCrLf)

      st.Append("<tr>")
      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
      st.Append(Global_Utils.FormButton("set_off_delay", "Set"))
      st.Append("</td>")

      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))
      ' Entries 0 through 255 use the same text for name and value, so a stored value of 5
      ' preselects the entry "5". The count of 256 passed to FormDropDown matches the array
      ' length.
      Dim arr(255) As Global_Enums.pair
      For z = 0 To 255
        arr(z).Name = z.ToString
        arr(z).Value = z.ToString
      Next
      ' On a failed read the cell is closed empty rather than skipped, so the row keeps its
      ' four-column shape.
      If reproc Then
        current_parm_val = Global_Utils.CITB(current_parm_val)

        st.Append(Global_Utils.FormDropDown("Off Delay in minutes:", "off_delay", arr, 256, current_parm_val))

      End If
      st.Append("</td>")
      st.Append("</tr>" & vbCrLf)        ' Timer minutes since last motion

      ' A failed read or a post_error adds a warning row, and post_error picks the message. With
      ' Rube True and post_error False, reproc is False, so the "No response" text is shown.
      If Not reproc Or post_error Then

        st.Append("<tr>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 4))

        If post_error Then
          st.Append("<font color=""#FF0000"">" & "The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete." & "</font>")
        Else
          st.Append("<font color=""#FF0000"">" & "No response from the sensor, try re-moving and re-inserting the batteries/power to wake it up." & "</font>")

        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)        ' Timer minutes since last motion

      End If

      ' iTR flips once for the whole block, so the warning row shares its class with the rows
      ' above it.
      iTR = iTR Xor 1
    End If


    '  LED Config
    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H5257 Or dv.zwave_MFG_Prod_Type = &H5457 Or dv.zwave_MFG_Prod_Type = &H5252 Then '0x4457 0x5257 0x5457 0x5252
      ' The same four product types are tested for any manufacturer ID. The LED mode is parameter
      ' 3, with options 0 and 1.
      If Rube Then
        reproc = False
      Else
        reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)        ' LED Config
      End If
      st.Append("<tr>")

      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
      st.Append(Global_Utils.FormButton("set_led", "Set"))
      st.Append("</td>")
      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

      ' Each Dim arr lives only inside its own If block, so the blocks can reuse the name with
      ' different sizes.
      Dim arr(1) As Global_Enums.pair
      arr(0).Name = "On if controlled device is On"
      arr(0).Value = "0"
      arr(1).Name = "On if controlled device is Off"
      arr(1).Value = "1"

      If reproc Then
        current_parm_val = Global_Utils.CITB(current_parm_val)
        st.Append(Global_Utils.FormDropDown("LED Mode:", "led_always_on", arr, 2, current_parm_val))

      End If
      st.Append("</td>")
      st.Append("</tr>" & vbCrLf)
      iTR = iTR Xor 1
    End If

    '   input reversal
    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H5257 Or dv.zwave_MFG_Prod_Type = &H5457 Or dv.zwave_MFG_Prod_Type = &H5252 Then      '0x4457 '0x5257 '0x5457 '0x5252
      ' Type 0x5252 passes the outer test but gets no input-reversal row; the other three types
      ' read parameter 4.
      If dv.zwave_MFG_Prod_Type <> &H5252 Then
        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 4, current_parm_val, False)        ' Input reversal
        End If
        st.Append("<tr>")

        ' This button cell always uses the fixed "tableroweven" class, while the control cell
        ' beside it follows iTR.
        st.Append(Global_Utils.HTML_StartCell("tableroweven", 1, 0))
        st.Append(Global_Utils.FormButton("set_switch_reverse", "Set"))
        st.Append("</td>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

        Dim arr(1) As Global_Enums.pair
        arr(0).Name = "Top paddle turns load On"
        arr(0).Value = "0"
        arr(1).Name = "Bottom paddle turns load On"
        arr(1).Value = "1"

        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormDropDown("Switch Reverse:", "switch_reverse", arr, 2, current_parm_val))

        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1
      End If
    End If

    '   LED flicker
    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H5257 Or dv.zwave_MFG_Prod_Type = &H5457 Then
      ' LED flicker needs one of three product types, any product ID except 0x3034, and
      ' manufacturer 0x1 or 0x113. It reads parameter 19, which has three options.
      If dv.zwave_MFG_Prod_ID <> &H3034 Then
        If dv.zwave_MFG_ID = &H1 Or dv.zwave_MFG_ID = &H113 Then
          If Rube Then
            reproc = False
          Else
            reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 19, current_parm_val, False)        ' LED flicker
          End If

          st.Append("<tr>")
          st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
          st.Append(Global_Utils.FormButton("set_led_flicker", "Set"))
          st.Append("</td>")
          st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

          Dim arr(2) As Global_Enums.pair
          arr(0).Name = "Do not flicker LED when attached load is controlled"
          arr(0).Value = "0"
          arr(1).Name = "Flicker LED while transmitting"
          arr(1).Value = "1"
          arr(2).Name = "Flicker LED for 1 second when transmitting starts"
          arr(2).Value = "2"

          If reproc Then
            current_parm_val = Global_Utils.CITB(current_parm_val)
            st.Append(Global_Utils.FormDropDown("LED Flicker Mode:", "led_flicker", arr, 3, current_parm_val))

          End If

          st.Append("</td>")
          st.Append("</tr>" & vbCrLf)
          iTR = iTR Xor 1
        End If
      End If
    End If

    '   Current sense config
    If dv.zwave_MFG_ID = &H1 And dv.zwave_MFG_Prod_Type = &H5252 Or dv.zwave_MFG_ID = &H113 And dv.zwave_MFG_Prod_Type = &H4457 And dv.zwave_MFG_Prod_ID = &H3034 Or dv.zwave_MFG_ID = &H1 And dv.zwave_MFG_Prod_Type = &H5250 And dv.zwave_MFG_Prod_ID = &H3030 Then '0x5252= 21074  0x4457 = 17495  0x3034 = 12340   0x5250 = 21072
      ' In VB, And binds tighter than Or, so the test above matches three exact combinations:
      ' manufacturer 0x1 with type 0x5252; manufacturer 0x113 with type 0x4457 and ID 0x3034; or
      ' manufacturer 0x1 with type 0x5250 and ID 0x3030. A device with manufacturer 0x113 and type
      ' 0x5252, for example, gets no current-sense row.
      If Rube Then
        reproc = False
      Else
        reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 29, current_parm_val, False)       ' Current sense config - only support on aeon 150W dimmer and Evolve on_off and evolve dimmer
      End If
      st.Append("<tr>")
      ' As in the input-reversal row, the button cell here is fixed to "tableroweven".
      st.Append(Global_Utils.HTML_StartCell("tableroweven", 1, 0))
      st.Append(Global_Utils.FormButton("set_current_sense", "Set"))
      st.Append("</td>")
      st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

      Dim arr(1) As Global_Enums.pair
      arr(0).Name = "Do Not Use Load Current Sense"
      arr(0).Value = "0"
      arr(1).Name = "Use Load Current Sense"
      arr(1).Value = "1"

      If reproc Then
        current_parm_val = Global_Utils.CITB(current_parm_val)
        st.Append(Global_Utils.FormDropDown("Current Sense:", "current_sense", arr, 2, current_parm_val))

      End If
      st.Append("</td>")
      st.Append("</tr>" & vbCrLf)
      iTR = iTR Xor 1
    End If

    '   dimmer ramp rates
    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H4450 Then
      ' Three ramp-rate rows follow, each gated by the same type and ID filter. Each row pairs a
      ' step parameter and a timer parameter (7/8, 9/10 and 11/12) in one cell, split by a <br>.
      If dv.zwave_MFG_Prod_ID = &H3230 Or dv.zwave_MFG_Prod_ID = &H3030 Or dv.zwave_MFG_Prod_ID = &H3033 Then
        st.Append("<tr>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
        st.Append(Global_Utils.FormButton("set_dimrate_onoff", "Set"))
        st.Append("</td>")
        ' Unlike the earlier blocks, the control cell is opened before the read, so a failed read
        ' still leaves the button and an empty cell.
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))
        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 7, current_parm_val, False)       ' Ramp Rate for On Off commands - step
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          ' The ranges in the label are only text; nothing here checks the value. The width
          ' argument of 3 fits up to 255.
          st.Append(Global_Utils.FormTextBox("&nbsp;Ramp Rate for On Off commands<br>Step (1-99):", "onoff_step", current_parm_val, 3))
        End If
        st.Append("<br>")
        If Rube Then
          reproc = False
        Else
          ' The timer is read separately from the step, so either text box can appear without the
          ' other. By the label's scale, a timer of 50 means 500 milliseconds.
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 8, current_parm_val, False) ' Ramp Rate for On Off commands - timer
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "onoff_timer", current_parm_val, 3))

        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1
      End If
    End If


    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H4450 Then
      ' This row uses the same filter as the On/Off ramp row and covers local control through
      ' parameters 9 and 10.
      If dv.zwave_MFG_Prod_ID = &H3230 Or dv.zwave_MFG_Prod_ID = &H3030 Or dv.zwave_MFG_Prod_ID = &H3033 Then
        st.Append("<tr>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
        st.Append(Global_Utils.FormButton("set_dimrate_local", "Set"))
        st.Append("</td>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))
        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 9, current_parm_val, False) '  Ramp Rate for local control - step
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormTextBox("&nbsp;Ramp Rate for Local Control<br>Step (1-99):", "local_step", current_parm_val, 3))

        End If
        st.Append("<br>")
        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 10, current_parm_val, False)  '  Ramp Rate for local control - timer
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3))

        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1
      End If
    End If

    If dv.zwave_MFG_Prod_Type = &H4457 Or dv.zwave_MFG_Prod_Type = &H4450 Then
      ' This row covers All On/Off commands through parameters 11 and 12, under the same filter.
      If dv.zwave_MFG_Prod_ID = &H3230 Or dv.zwave_MFG_Prod_ID = &H3030 Or dv.zwave_MFG_Prod_ID = &H3033 Then
        st.Append("<tr>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
        st.Append(Global_Utils.FormButton("set_dimrate_allonoff", "Set"))
        st.Append("</td>")
        st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 11, current_parm_val, False) '  Ramp Rate for All On/Off commands - Step
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormTextBox("&nbsp;Ramp Rate for All On/Off commands<br>Step (1-99):", "allonoff_step", current_parm_val, 3))

        End If
        st.Append("<br>")
        If Rube Then
          reproc = False
        Else
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 12, current_parm_val, False)   '  Ramp Rate for All On/off commands - timer
        End If
        If reproc Then
          current_parm_val = Global_Utils.CITB(current_parm_val)
          st.Append(Global_Utils.FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "allonoff_timer", current_parm_val, 3))

        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1
      End If
    End If

    '   pollgroup1
    Dim pg As Integer

    ' The poll-group rows apply only to manufacturer 0x1 or 0x113 with type 0x5457 and product ID
    ' 0x3033.
    If dv.zwave_MFG_ID = &H1 Or dv.zwave_MFG_ID = &H113 Then
      If dv.zwave_MFG_Prod_Type = &H5457 Then    '  0x5457
        If dv.zwave_MFG_Prod_ID = &H3033 Then
          ' pg starts at -1, so a failed read leaves it there and the frequency row below is
          ' skipped.
          pg = -1
          st.Append("<tr>")
          st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
          st.Append(Global_Utils.FormButton("set_pollgroup1", "Set"))
          st.Append("</td>")
          st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))

          ' Rube is not checked here, so this read always goes to the node.
          reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 21, current_parm_val, False) ' poll the first node in group 1 Synchronization
          If reproc Then
            current_parm_val = Global_Utils.CITB(current_parm_val)

            ' pg is the position in ppg of the entry matching the device's value: 0 gives position
            ' 1 ("Disabled"), 1 gives position 2 ("Enabled"), and any other value gives position
            ' 0, the blank entry.
            Select Case current_parm_val
              Case 0
                pg = 1
              Case 1
                pg = 2
              Case Else
                pg = 0
            End Select

            Dim ppg(2) As Global_Enums.pair
            ppg(0).Name = ""
            ppg(0).Value = "-1"

            ppg(1).Name = "Disabled"
            ppg(1).Value = "0"

            ppg(2).Name = "Enabled"
            ppg(2).Value = "1"

            ' ppg.Length is 3, which keeps the count in step with the three entries declared
            ' above.
            st.Append(Global_Utils.FormDropDown("&nbsp;Poll the first node in association group 1 (synchronization):", "pollgroup1", ppg, ppg.Length, pg))

          End If
          st.Append("</td>")
          st.Append("</tr>" & vbCrLf)
          iTR = iTR Xor 1

          ' The frequency row appears only when the device reported 1 (enabled), which maps pg to
          ' 2. Because iTR was just flipped, this row takes the opposite class.
          If pg = 2 Then
            st.Append("<tr>")
            st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 1, 0))
            st.Append(Global_Utils.FormButton("set_pollgroup1time", "Set"))
            st.Append("</td>")
            st.Append(Global_Utils.HTML_StartCell(Web_UI.trclass(iTR), 3, 0))
            ' Parameter 20 is read without checking Rube, just like parameter 21 above.
            reproc = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 20, current_parm_val, False) '  Poll Frequency for first node group 1 polling
            If reproc Then
              current_parm_val = Global_Utils.CITB(current_parm_val)
              ' Per the label, 0 turns the polling off, and 1 to 255 sets the interval in minutes.
              st.Append(Global_Utils.FormTextBox("&nbsp;Poll frequency for first node group 1 polling:<br>Minutes (1-255, 0 Disables):", "pollgroup1time", current_parm_val, 3))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

          End If

        End If
      End If
    End If


  End Sub

#End Region

End Module
