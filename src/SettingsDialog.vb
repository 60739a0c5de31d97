Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Edits the add-in's one user setting, the default country. OK saves it and applies it to the
''' active document's drawing, as the panel's country combo does; Cancel changes nothing.
''' </summary>
Public Class SettingsDialog

    Private ReadOnly visioApplication As Visio.Application

    <CLSCompliant(False)> _
    Public Sub New(visioApplication As Visio.Application)
        InitializeComponent()
        Me.visioApplication = visioApplication

        For Each country As String In My.Settings.Countries
            CountryCombo.Items.Add(country)
        Next
        ' A saved country that is not in the list leaves the combo without a selection.
        CountryCombo.SelectedIndex = CountryCombo.Items.IndexOf(My.Settings.DefaultCountry)
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        If CountryCombo.SelectedItem IsNot Nothing Then
            My.Settings.DefaultCountry = CountryCombo.SelectedItem.ToString
            My.Settings.Save()

            Dim sink As ApplicationEventSink = Nothing
            If Globals.ThisAddIn IsNot Nothing Then
                sink = Globals.ThisAddIn.AppEventSink
            End If
            If visioApplication IsNot Nothing AndAlso sink IsNot Nothing Then
                Dim doc As Visio.Document = visioApplication.ActiveDocument
                If doc IsNot Nothing Then
                    Dim drawing As nicDrawing = sink.GetDrawing(doc)
                    If drawing IsNot Nothing Then
                        drawing.SetCountry()
                    End If
                End If
            End If
        End If
        ' OKButton.DialogResult closes the dialog once this handler returns. CancelDialogButton
        ' only closes it, through its DialogResult, so Cancel changes nothing.
    End Sub

End Class
