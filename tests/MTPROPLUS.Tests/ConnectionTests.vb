Imports System.IO
Imports Xunit
Imports MTPRO_PLUS

Public Class ConnectionTests

    <Fact>
    Sub StartPluggedInShowsTheTester()
        Run(Sub()
                NewTester()
                Dim form As Main = OpenForm()
                Try
                    Assert.Equal("Device Connected!", form.TextBox_USB.Text)
                    Assert.Contains("CONNECTION STATUS: Device Connected!", Boxes)
                    Assert.Equal({"Connect_tab", "Personal_tab", "Grain_tab", "Software_tab", "Graindata_tab", "Diag_tab"}, Tabs(form))
                    Assert.Equal("300.12", form.TextBox_Software_Current.Text)
                    Assert.Equal("300.5", form.TextBox_Grain_Current.Text)
                    Assert.Equal("4321", form.TextBox_Serial.Text)
                    Assert.Equal("3/14/2024", form.TextBox_Date.Text)
                Finally
                    CloseForm()
                End Try
            End Sub)
    End Sub

End Class
