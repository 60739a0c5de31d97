''' <summary>
''' Shows a collection of nicProduct results in a list view and displays the selected product's
''' properties and picture. FillList adds one item per product with its part number, description and
''' range, keeps the product in the item's Tag and selects the first item. The selection handler
''' reads that Tag back to fill the property grid and picture box. A checkbox switches the picture
''' between zoomed and centered.
''' </summary>
Public Class SelectProduct

#Region "Attributes"

#End Region

#Region "Functions"
    Public Sub FillList(ByVal results As System.Collections.ObjectModel.Collection(Of nicProduct))
        If results Is Nothing Then
            Return
        End If

        ' Existing items are not cleared here, so a second call appends to the earlier results.
        For Each data As nicProduct In results
            Dim listItem As ListViewItem = Nothing
            listItem = Me.lsvResults.Items.Add(data.PartNumber _
                                              , data.FullDescription & " - " & data.Range _
                                              , 3)
            listItem.ImageIndex = listItem.ImageIndex
            ' The Tag is how the selection handler gets the product back from the item.
            listItem.Tag = data
        Next

        If Me.lsvResults.Items.Count > 0 Then
            Me.lsvResults.Items.Item(0).Selected = True
        End If
    End Sub

#End Region

#Region "GUI"
    Private Sub lsvResults_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lsvResults.SelectedIndexChanged
        ' An empty selection is ignored, and only the first selected item is shown.
        If Me.lsvResults.SelectedItems.Count = 0 Then
            Return
        End If

        Try

            'Set product and image
            Dim selectedItem As ListViewItem = Me.lsvResults.SelectedItems.Item(0)
            If TryCast(selectedItem.Tag, nicProduct) IsNot Nothing Then
                Dim elem As nicProduct = DirectCast(selectedItem.Tag, nicProduct)

                Me.prgResult.SelectedObject = elem

                ' A product without its own image shows its master's image instead.
                If elem.Image Is Nothing Then
                    Me.pcbResult.Image = elem.Master.Image
                Else
                    Me.pcbResult.Image = elem.Image
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so they never leave this handler.
            Common.LogException(ex)
        End Try


    End Sub

    Private Sub CheckBoxZoomResult_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxZoomResult.CheckedChanged
        If Me.CheckBoxZoomResult.Checked Then
            Me.pcbResult.SizeMode = PictureBoxSizeMode.Zoom
        Else
            Me.pcbResult.SizeMode = PictureBoxSizeMode.CenterImage
        End If
    End Sub

#End Region

End Class
