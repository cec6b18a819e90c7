''' <summary>
''' Checks Form1's settings that are set from menu items. Log scale is a plain toggle. The other
''' settings take InputBox answers, which Click queues and the harness types into the dialog. Each
''' setting is given a valid value first, then answers that must leave both the field and its menu
''' caption unchanged.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub Log_scale_toggles_Log_sw_and_its_text()
        Sta(Sub()
                Dim form = StartForm()
                Click(form, "LogScale")
                ' Log_sw alternates between 2 and 1, and the caption reads Linear scale at 2 and
                ' Log scale at 1.
                Assert.Equal(2, GetField(form, "Log_sw"))
                Assert.Equal("Linear scale", Item(Of ToolStripMenuItem)(form, "LogScale").Text)
                Click(form, "LogScale")
                Assert.Equal(1, GetField(form, "Log_sw"))
                Assert.Equal("Log scale", Item(Of ToolStripMenuItem)(form, "LogScale").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Settings_take_a_typed_value_and_keep_it_on_an_empty_or_non_numeric_answer()
        Sta(Sub()
                Dim form = StartForm()
                For Each answer In {"800", ""}
                    Click(form, "ChangeIndicatorScale", answer)
                    Assert.Equal(800.0, GetField(form, "indicator_scale"))
                    Assert.Equal("Change indicator scale 800 [-]", Item(Of ToolStripMenuItem)(form, "ChangeIndicatorScale").Text)
                Next
                For Each answer In {"20", "", "warm"}
                    Click(form, "Temperature_setting", answer)
                    Assert.Equal(20.0, GetField(form, "temp"))
                    ' sound_c follows the temperature as 331.5 + 0.61 × temp, so 20 degrees gives
                    ' 343.7, checked to 9 decimal places.
                    Assert.Equal(331.5 + 0.61 * 20, GetField(form, "sound_c"), 9)
                    Assert.Equal("Temperature 20 [deg]", Item(Of ToolStripMenuItem)(form, "Temperature_setting").Text)
                Next
                For Each answer In {"0.05", "", "near"}
                    Click(form, "Mic_Diatance_setting", answer)
                    Assert.Equal(0.05, GetField(form, "Diatance_mic"))
                    Assert.Equal("Mic distance 0.05 [m]", Item(Of ToolStripMenuItem)(form, "Mic_Diatance_setting").Text)
                Next
                For Each answer In {"2", ""}
                    Click(form, "Measurement_Period_Factor", answer)
                    Assert.Equal(2.0, GetField(form, "measurement_period"))
                    ' The interval is 2048 / 8820 s times the factor, in milliseconds. A factor of
                    ' 2 gives CInt(464.4) = 464.
                    Assert.Equal(CInt(2048 / 8820 * 2 * 1000), Item(Of Timer)(form, "Timer1").Interval)
                Next
                Click(form, "Trigger_SW")
                Click(form, "Measurement_Period_Factor", "1")
                ' With the trigger on, the interval for factor 1 is tripled: 3 × CInt(232.2) =
                ' 696.
                Assert.Equal(3 * CInt(2048 / 8820 * 1000), Item(Of Timer)(form, "Timer1").Interval)
            End Sub)
    End Sub
End Class
