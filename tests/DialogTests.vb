Imports System.IO
Imports Microsoft.Office.Core
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>The Settings and About dialogs and the two BoM report buttons.</summary>
Public Class DialogTests

    ''' <summary>
    ''' Clicks a ribbon button and plays the modal dialog of type T it shows; play must close it.
    ''' Any other box, or the dialog left open, is closed and fails the test.
    ''' </summary>
    Private Shared Sub PlayDialog(Of T As Form)(ByVal button As RibbonButton, ByVal play As Action(Of T))
        ' played flips when the first modal T is handed to play, so that form, if still open on a
        ' later tick, lands in others as left open. failure keeps what play threw so that it is
        ' rethrown after the timer is gone rather than inside the Tick handler.
        Dim played As Boolean, failure As Exception = Nothing
        ' Titles of every modal form the timer closed without playing it, so that Assert.Empty at
        ' the end names each box that intruded.
        Dim others As New List(Of String)
        ' Boxes from work that earlier tests' panels left queued (their workers' completions) are not this dialog's.
        Using New DialogAnswerer()
            TestHost.Pump()
        End Using
        ' Tick is a Windows Forms timer event, raised through the message loop that ShowDialog
        ' runs while button.Click is still blocked. That is how the handler reaches a dialog the
        ' click opened.
        Using timer As New Timer() With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       ' ToList takes a snapshot first, because closing a form
                                       ' inside the loop changes Application.OpenForms while it is
                                       ' being enumerated.
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
                                           If TypeOf f Is T AndAlso Not played Then
                                               played = True
                                               Try
                                                   play(DirectCast(f, T))
                                               Catch ex As Exception
                                                   failure = ex
                                                   f.Close()
                                               End Try
                                           Else
                                               ' Closing the form ends its ShowDialog, so Click can
                                               ' return even when play left its dialog open or
                                               ' another box appeared.
                                               others.Add(f.Text & If(TypeOf f Is T, " (left open)", ""))
                                               f.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            button.Click()
        End Using
        ' play's exception is kept as the inner exception, so its own assertion message still
        ' shows.
        If failure IsNot Nothing Then Throw New Exception("The dialog's play failed", failure)
        ' played stays False when no modal T was visible on any tick, for example when the button
        ' showed nothing or showed a different form.
        Assert.True(played)
        Assert.Empty(others)
    End Sub

    <Fact>
    Public Sub SettingsOkSavesTheCountryAndSetsTheDrawingsCancelLeavesBoth()
        ' The user's default is restored and saved in Finally, so the "UK" and "France" values set
        ' here don't carry into later runs or tests.
        Dim saved = MySettings.Default.DefaultCountry
        Try
            Using host As New TestHost()
                Dim ribbon As New RibbonHost(host.Loader.Ribbon)
                MySettings.Default.DefaultCountry = "UK"
                Dim doc = StartTests.NewDrawing(host, False)
                Dim country = doc.DocumentSheet.Cells("User.Country")
                ' OK path: the combo lists the configured countries in order and starts on the
                ' current default. Choosing France must then update both the setting and the open
                ' drawing's User.Country cell.
                PlayDialog(Of SettingsDialog)(ribbon.Button("buttonOpenNCSSettings"),
                                              Sub(d)
                                                  Assert.Equal(MySettings.Default.Countries.Cast(Of String)(), d.CountryCombo.Items.Cast(Of String)())
                                                  Assert.Equal("UK", d.CountryCombo.SelectedItem)
                                                  d.CountryCombo.SelectedItem = "France"
                                                  d.OKButton.PerformClick()
                                              End Sub)
                Assert.Equal("France", MySettings.Default.DefaultCountry)
                Assert.Equal("France", country.ResultStr(""))

                ' Cancel path: the dialog reopens on the value OK stored. Choosing Spain and then
                ' cancelling must leave both the setting and the cell at France.
                PlayDialog(Of SettingsDialog)(ribbon.Button("buttonOpenNCSSettings"),
                                              Sub(d)
                                                  Assert.Equal("France", d.CountryCombo.SelectedItem)
                                                  d.CountryCombo.SelectedItem = "Spain"
                                                  d.CancelDialogButton.PerformClick()
                                              End Sub)
                Assert.Equal("France", MySettings.Default.DefaultCountry)
                Assert.Equal("France", country.ResultStr(""))
            End Using
        Finally
            MySettings.Default.DefaultCountry = saved
            MySettings.Default.Save()
        End Try
    End Sub

    ''' <summary>
    ''' The texts come from the add-in's assembly; Help hands the help file beside the add-in to the
    ''' viewer named by MONO_HELP_VIEWER (here a script noting its argument); without the file the
    ''' box says so, even with an assembly made in memory loaded (XmlSerializer makes one for the
    ''' settings' country list).
    ''' </summary>
    <Fact>
    Public Sub AboutShowsTheAddInsInfoOpensItsHelpAndMissesNoHelpFileSilently()
        ' The About box is expected to point at MineRo.htm in the host's base directory, the same
        ' path the viewer must receive.
        Dim helpFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MineRo.htm")
        Dim viewer = Path.Combine(Path.GetTempPath(), "MineRoHelpViewer.sh")
        Dim opened = viewer & ".out"
        File.Delete(opened)
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & opened & """" & vbLf)
        ' WaitForExit makes sure the script is executable before the dialog can launch it.
        Process.Start("chmod", "+x """ & viewer & """").WaitForExit()
        ' The previous value is put back in Finally, so later tests see the environment unchanged.
        Dim oldViewer = Environment.GetEnvironmentVariable("MONO_HELP_VIEWER")
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Try
            Using host As New TestHost()
                Dim ribbon As New RibbonHost(host.Loader.Ribbon)
                PlayDialog(Of AboutBox)(ribbon.Button("buttonOpenNCSAbout"),
                                        Sub(box)
                                            Assert.Equal("About MineRo", box.Text)
                                            Assert.Equal({"MineRo", "Version 1.0.0.0", "Copyright © Nortavel Cabling Solutions 2026", "Nortavel Cabling Solutions"},
                                                         {box.LabelProductName.Text, box.LabelVersion.Text, box.LabelCopyright.Text, box.LabelCompanyName.Text})
                                            Assert.StartsWith("The MineRo add-in for Microsoft Visio", box.TextBoxDescription.Text)
                                            Assert.Equal(helpFile, box.HelpProvider1.HelpNamespace)
                                            box.ButtonHelp.PerformClick()
                                            box.OKButton.PerformClick()
                                        End Sub)
                ' The viewer runs as a separate process, so the test polls up to 100 times at 50
                ' ms each, about 5 seconds, for a non-empty output line.
                For i = 1 To 100
                    If File.Exists(opened) AndAlso File.ReadAllText(opened).Trim() <> "" Then Exit For
                    Threading.Thread.Sleep(50)
                Next
                Assert.Equal(helpFile, File.ReadAllText(opened).Trim())

                ' Reading Countries makes XmlSerializer load its generated assembly. The IsDynamic
                ' check confirms such an assembly is present before the missing-file case runs.
                Assert.NotEmpty(MySettings.Default.Countries)
                Assert.Contains(AppDomain.CurrentDomain.GetAssemblies(), Function(a) a.IsDynamic)
                ' Renaming the help file makes the About box's lookup fail. The Finally restores
                ' it even if the assertion throws, so later tests still find it.
                File.Move(helpFile, helpFile & ".away")
                Try
                    ' No dialog is played here. The answerer records the boxes shown, and the
                    ' missing file must produce the path error text.
                    Using answers As New DialogAnswerer()
                        ribbon.Button("buttonOpenNCSAbout").Click()
                        Assert.Contains("File path error: Unable to find MineRo.htm", answers.Shown)
                    End Using
                Finally
                    File.Move(helpFile & ".away", helpFile)
                End Try
            End Using
        Finally
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", oldViewer)
        End Try
    End Sub

    ''' <summary>
    ''' Each button runs VisRpt for its definition's exact name (the BoM Summary definition, whose
    ''' name starts with the BoM one's, does not stand in for it), says a missing one is missing,
    ''' and turns away a drawing that is not Nortavel's.
    ''' </summary>
    <Fact>
    Public Sub ReportButtonsRunTheirDefinitionsOnlyOnANortavelDrawing()
        Using host As New TestHost()
            Dim ribbon As New RibbonHost(host.Loader.Ribbon)
            Dim report1 = ribbon.Button("buttonReport1"), report2 = ribbon.Button("buttonReport2")
            Dim visRpt = host.App.Addons("VisRpt")
            ' A blank drawing not based on the Nortavel template: each button must refuse it,
            ' giving two identical boxes and no VisRpt run.
            host.App.Documents.Add("")
            Using answers As New DialogAnswerer()
                report1.Click()
                report2.Click()
                Assert.Equal(2, answers.Shown.Count)
                Assert.All(answers.Shown, Sub(s) Assert.Equal("MineRo Explorer: This report is for use with Nortavel Visio Template based drawings only", s))
            End Using

            ' A definition without a Name, ahead of the others, is passed over.
            Dim template = Path.Combine(Path.GetTempPath(), "Nortavel.vst")
            ' The copy inserts a Prop.visPropRptOld cell, whose formula is an empty
            ' ReportDefinition, just ahead of the BoM Summary cell in the template's XML.
            File.WriteAllText(template, File.ReadAllText(TestHost.DataFile("Nortavel.vst")).Replace("<Cell N=""Prop.visPropRptBoMSummary"" ", "<Cell N=""Prop.visPropRptOld"" F='&lt;ReportDefinition/&gt;'/><Cell N=""Prop.visPropRptBoMSummary"" "))
            Dim doc As Visio.Document
            Using New DialogAnswerer(DialogResult.No)
                doc = host.App.Documents.Add(template)
            End Using
            TestHost.Quietly(Sub()
                                 report1.Click()
                                 report2.Click()
                             End Sub)
            ' Runs follow click order: report1 ran the BoM Summary definition and report2 the BoM
            ' one, each named in full. The nameless definition was skipped.
            Assert.Equal({"/rptDefName=""Nortavel Cabling Solutions BoM Summary""", "/rptDefName=""Nortavel Cabling Solutions BoM"""}, visRpt.Runs)

            ' With the BoM row deleted, only the Summary definition remains. Its name begins with
            ' the BoM one's, yet report2 must not use it.
            Dim bom = doc.DocumentSheet.CellsU("Prop.visPropRptBoM")
            doc.DocumentSheet.DeleteRow(bom.Section, bom.Row)
            Using answers As New DialogAnswerer()
                report2.Click()
                report1.Click()
                ' Only report2 shows a box. report1 still finds its definition and runs without
                ' one.
                Assert.Equal({"MineRo Explorer: Nortavel Cabling Solutions BoM report definition is missing"}, answers.Shown)
            End Using
            ' Three runs: the two from before plus report1's second BoM Summary run. report2 added
            ' none.
            Assert.Equal(3, visRpt.Runs.Count)
            Assert.Equal("/rptDefName=""Nortavel Cabling Solutions BoM Summary""", visRpt.Runs(2))
        End Using
    End Sub

End Class
