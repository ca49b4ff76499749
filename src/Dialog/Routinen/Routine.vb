Imports System.Windows.Forms

Namespace Dialog.Routinen
Public Class ComboBox

#Region "Add-Item"
    ' Item als Text einer ComboBox hinzufügen, falls es sie dort nicht gibt, und in die Liste übernehmen
    Public Shared Sub AddItem(ByVal oCombobox As System.Windows.Forms.ComboBox)
        With oCombobox
            If String.IsNullOrEmpty(.Text) = False Then
                If .FindStringExact(.Text) = -1 Then .Items.Add(.Text)
            Else
                Exit Sub
            End If
        End With
    End Sub

    Public Shared Sub AddItem(ByVal oCombobox As System.Windows.Forms.ComboBox, ByVal strString As String)
        With oCombobox
            If String.IsNullOrEmpty(strString) = False Then
                If .FindStringExact(strString) = -1 Then
                    Try
                        .BeginUpdate()
                        .Items.Add(strString)
                    Finally
                        .EndUpdate()
                    End Try
                End If
            Else
                Exit Sub
            End If
        End With
    End Sub
#End Region

#Region "Del-Item"
    ' Aktuellen Eintrag der ComboBox aus der Liste löschen
    Public Shared Sub DelItem(ByVal oCombobox As System.Windows.Forms.ComboBox)
        With oCombobox
            If .SelectedIndex > -1 Then
                ' Wenn der Eintrag im SelectedIndex existiert
                .Items.RemoveAt(.SelectedIndex)
                .Text = ""
            Else
                ' Wenn er per .Text irgendwann ausgewählt worden ist
                Dim lngIndex As Integer = .FindStringExact(.Text)
                If lngIndex > -1 Then
                    .Items.RemoveAt(lngIndex)
                    .Text = ""
                End If
            End If
        End With
    End Sub
    ' Aktuellen Eintrag der ComboBox aus der Liste löschen
    Public Shared Sub DelItem(ByVal oCombobox As System.Windows.Forms.ComboBox, ByVal strString As String)
        Dim lngSelected As Integer, lngFound As Integer
        With oCombobox
            lngSelected = .SelectedIndex
            lngFound = .FindStringExact(strString)
            If lngFound > -1 Then
                ' Der Eintrag existiert
                Try
                    .BeginUpdate()
                    .Items.RemoveAt(lngFound)
                Finally
                    .EndUpdate()
                End Try
                If lngSelected = lngFound Then
                    ' Es war der selectierte
                    If lngFound >= .Items.Count Then
                        lngFound = .Items.Count - 1
                    End If
                    .SelectedIndex = lngFound
                ElseIf lngSelected > lngFound Then
                    ' Es war ein höherer Eintrag als der selectierte
                    .SelectedIndex = lngSelected - 1
                Else
                    ' Es war ein niedrigerer
                End If
            End If
        End With
    End Sub
#End Region

#Region "Insert-Value"
    'Text der ComboBox an der aktuellen SelectionStart-Position einfügen und eventuell selektierten Text ersetzen
    Public Shared Sub InsertValue(ByVal oCombobox As System.Windows.Forms.ComboBox, ByVal Value As String, Optional ByVal SelectStart As Integer = -1, Optional ByVal SelectLength As Integer = -1)
        Dim strText As String

        If SelectStart < 0 Then SelectStart = oCombobox.SelectionStart
        If SelectLength < 0 Then SelectLength = oCombobox.SelectionLength

        strText = oCombobox.Text
        If strText Is Nothing Then strText = ""

        oCombobox.Text = Left(strText, SelectStart) & Value & Mid(strText, SelectStart + 1 + SelectLength)
        oCombobox.SelectionStart = SelectStart + Value.Length
        oCombobox.SelectionLength = 0
    End Sub
#End Region

End Class

Public Class ListBox

#Region "Add-SingleItem"

    ' Item einer ListBox hinzufügen, falls es noch nicht in der Liste enthalten war
    Public Shared Sub AddSingleItem(ByVal oListBox As System.Windows.Forms.ListBox, ByVal objValue As Object, Optional ByVal Index As Integer = -1, Optional ByVal Compare As CompareMethod = CompareMethod.Text)
        If objValue Is Nothing Then Exit Sub

        With oListBox
            If Compare = CompareMethod.Text Then
                If .FindStringExact(objValue.ToString) > -1 Then Exit Sub
            ElseIf Compare = CompareMethod.Binary Then
                If .Items.Contains(objValue) = True Then Exit Sub
            End If

            Select Case Index
                Case -3
                    ' Dem Array oben hinzufügen
                    .Items.Insert(0, objValue)
                Case -2
                    ' Einfügen nach dem SelectedIndex
                    If .SelectedIndex > -1 Then
                        .Items.Insert(.SelectedIndex + 1, objValue)
                    Else
                        .Items.Add(objValue)
                    End If
                Case -1
                    ' Dem Array unten hinzufügen
                    .Items.Add(objValue)
                Case Else
                    ' Aktuelle Position verwenden
                    If Index <= .Items.Count - 1 Then
                        ' Einfügen - Index im Rahmen
                        .Items.Insert(Index, objValue)
                    Else
                        ' Index zu hoch, also hinzufügen
                        .Items.Add(objValue)
                    End If
            End Select
        End With
    End Sub
#End Region

#Region "Del-Item"
    ' Item aus der Liste löschen
    Public Shared Sub DelItem(ByVal oListBox As System.Windows.Forms.ListBox, ByVal objValue As Object)
        With oListBox
            If .Items.Contains(objValue) = True Then .Items.Remove(objValue)
        End With
    End Sub

    Public Shared Sub DelItem(ByVal oListBox As System.Windows.Forms.ListBox, ByVal lngIndex As Integer)
        Dim intFrom As Integer
        With oListBox
            If .Items.Count = 0 Then
                Exit Sub
            End If

            Select Case lngIndex
                Case Is < -2
                    ' Ungültiger Index, nichts löschen
                Case -2
                    ' selektierte löschen
                    ' Mehrfach selektierte löschen
                    If .SelectedIndices.Count = 0 Then Exit Sub
                    intFrom = .SelectedIndex
                    .BeginUpdate()
                    Try
                        For intItem As Integer = .SelectedIndices.Count - 1 To 0 Step -1
                            .Items.RemoveAt(.SelectedIndices.Item(intItem))
                        Next
                        If .Items.Count = 0 Then Exit Sub

                        If intFrom < .Items.Count Then
                            .SelectedIndex = intFrom
                        Else
                            .SelectedIndex = .Items.Count - 1
                        End If
                    Catch ex As Exception
                        ' beim Neuladen entstehender Fehler sonst mit nichts selektiertem beachten
                    Finally
                        .EndUpdate()
                    End Try
                Case -1
                    ' selektierten Eintrag löschen, sonst den letzten
                    If .SelectedIndex = -1 Then
                        .Items.RemoveAt(.Items.Count - 1)
                    Else
                        lngIndex = .SelectedIndex
                        .Items.RemoveAt(.SelectedIndex)
                        If lngIndex >= .Items.Count Then
                            lngIndex = .Items.Count - 1
                        End If
                        .SelectedIndex = lngIndex
                    End If
                Case Else
                    If lngIndex < .Items.Count Then
                        ' Beliebigen Eintrag aus allen löschen
                        .Items.RemoveAt(lngIndex)
                    Else
                        ' Index ungültig, letzten Eintrag löschen
                        lngIndex = .Items.Count - 1
                        .Items.RemoveAt(lngIndex)
                    End If
            End Select
        End With
    End Sub
#End Region

#Region "Switch-Position In The List"
    ' Eintrag eines ListBox-Elements um eine Stelle erhöhen (verschieben)
    Public Shared Sub MoveUp(ByVal oListBox As System.Windows.Forms.ListBox)
        Dim IntFrom As Integer
        With oListBox
            For intItem As Integer = 0 To .SelectedIndices.Count - 1
                IntFrom = .SelectedIndices(intItem)
                If IntFrom > 0 Then
                    .Items.Insert(IntFrom - 1, .Items(IntFrom))
                    .SetSelected(IntFrom - 1, True)
                    .Items.RemoveAt(IntFrom + 1)
                End If
            Next
        End With
    End Sub

    ' Eintrag eines ListBox-Elements um eine Stelle verringern (verschieben)
    Public Shared Sub MoveDn(ByVal oListBox As System.Windows.Forms.ListBox)
        Dim IntFrom As Integer
        With oListBox
            For intItem As Integer = .SelectedIndices.Count - 1 To 0 Step -1
                IntFrom = .SelectedIndices(intItem)
                If IntFrom < .Items.Count - 1 Then
                    .Items.Insert(IntFrom + 2, .Items(IntFrom))
                    .SetSelected(IntFrom + 2, True)
                    .Items.RemoveAt(IntFrom)
                End If
            Next
        End With
    End Sub
#End Region

End Class
End Namespace
