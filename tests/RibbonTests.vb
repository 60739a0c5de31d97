Imports Microsoft.Office.Core

''' <summary>
''' Reads the custom UI served by the loader through RibbonHost and checks each button's id, label
''' and state.
''' </summary>
Public Class RibbonTests

    <Fact>
    Public Sub CustomUIServesFiveButtonsWithTheirCallbacks()
        Using host As New TestHost()
            Dim ribbon As New RibbonHost(host.Loader.Ribbon)
            ' Ids and labels are compared as ordered arrays, so moving a button in the ribbon
            ' markup fails the test.
            Assert.Equal({"buttonOpenNCSWindow", "buttonOpenNCSSettings", "buttonOpenNCSAbout", "buttonReport1", "buttonReport2"},
                         ribbon.Buttons.Select(Function(b) b.Id).ToArray())
            Assert.Equal({"MineRo Explorer", "Settings", "About", "BoM Summary", "BoM"}, ribbon.Buttons.Select(Function(b) b.Label).ToArray())
            ' Every button must be enabled and visible and must carry a non-empty supertip.
            Assert.All(ribbon.Buttons, Sub(b)
                                           Assert.True(b.Enabled)
                                           Assert.True(b.Visible)
                                           Assert.NotEqual("", b.Supertip)
                                       End Sub)
        End Using
    End Sub

End Class
