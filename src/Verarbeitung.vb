' Batch-processes picture files named on the command line or taken from the clipboard, applying
' one action per file through the RenraRia.Picture library: repair, rotate, export of image data,
' thumbnail or metadata, metadata import from sidecar files, or metadata removal. Main walks the
' arguments in order. Switches beginning with "-" or "+" set the shared gAction, and each later
' file or directory entry goes to the matching worker. Workers add problems to the shared oDebug
' container, which FehlerMelden prints to the progress form and empties after each file. Rewriting
' workers move the original to a ".~ab8" backup, write the new bytes, then delete or restore the
' backup.
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Collections.ObjectModel
Imports System.IO

Module Verarbeitung
  ''' <summary>
  ''' Shared error sink: workers append entries here, and FehlerMelden reads and clears it after
  ''' every processed file. Main sets it to Nothing after the loop, so no worker can run after Main
  ''' without a new container.
  ''' </summary>
  Public oDebug As ErrorContainer = New ErrorContainer("")
  ''' <summary>
  ''' Becomes True the first time FehlerMelden finds an error and is never reset; at the end of Main
  ''' it decides, together with bErrStop, whether Main returns False.
  ''' </summary>
  Private bDebug As Boolean = False
  ''' <summary>
  ''' Message texts indexed by ErrCode value; the eleven entries match the eleven enum members from
  ''' NoError (0) to ReadOnly (10), so a new ErrCode member needs a new entry here or ErrText(code)
  ''' throws IndexOutOfRangeException.
  ''' </summary>
  Public ReadOnly ErrText() As String = New String() {"", "", "", "", "", "", "", "", "", "", ""}
  ''' <summary>
  ''' Values are stored as error numbers in oDebug and printed in hexadecimal by FehlerMelden, e.g.
  ''' BackupRestoreFailure is 9 and shows as "9h".
  ''' </summary>
  Public Enum ErrCode
    NoError = 0
    UnknownError
    FileFormatUnknown
    IOError
    ExportBinFailure
    ExportTHMFailure
    ExportMetaFailure
    BackupCreateFailure
    BackupDeleteFailure
    BackupRestoreFailure
    [ReadOnly]
  End Enum
  Public Enum Casing
    None = 0
    Upper
    Lower
  End Enum
  ''' <summary>
  ''' When True, a directory argument resets the progress bar to that directory's file count; the
  ''' empty-switch case sets it back to True.
  ''' </summary>
  Private bStatus As Boolean = True
  ''' <summary>
  ''' Index in aFiles of the first file of the current run, or -1 when not yet known; the next file
  ''' found sets it and fixes the progress maximum from it.
  ''' </summary>
  Private lStart As Integer = -1
  ''' <summary>
  ''' Action applied to each following file; Repair (1) is the default, and Rotate uses the same
  ''' worker as Repair, which checks gAction itself.
  ''' </summary>
  Private Enum pAction
    Repair = 1
    ExportBin
    Rotate
    ExportTHM
    ExportMeta
    ImportMeta
    DeleteMeta
    DeleteMakerNotes
  End Enum
  Private gAction As pAction = pAction.Repair
  ''' <summary>
  ''' Current argument list; starts empty and is replaced wholesale by the clipboard contents when
  ''' "-clip" is met.
  ''' </summary>
  Private aFiles(-1) As String
  ''' <summary>
  ''' Only read at the end of Main; "-raus" clears it so that reported errors no longer make Main
  ''' return False.
  ''' </summary>
  Private bErrStop As Boolean = True
  ''' <summary>
  ''' Progress form passed to Main; every status, label and progress bar update goes through it, so
  ''' Main must set it before any worker runs.
  ''' </summary>
  Private _Fortschritt As Fortschritt
  ''' <summary>
  ''' Returns False only when at least one error was reported and "-raus" was not given; with no
  ''' arguments it shows an information box, closes the form and ends the process with End.
  ''' </summary>
  Public Function Main(ByVal Fortschritt As Fortschritt) As Boolean
    ' Background thread running GarbageCollection, which has no exit of its own; Main aborts it
    ' after the main loop.
    Dim thread As New System.Threading.Thread(AddressOf GarbageCollection)
    thread.Start()

    aFiles = commandfiles()
    _Fortschritt = Fortschritt
    Dim lCount As Integer
    Dim lClip As Integer
    Dim dStart As Double
    Dim dEnd As Double
    Dim strClip As String
    ' Any argument at all, even a lone switch, skips the information dialog.
    If aFiles.Length <> 0 Then GoTo Start
    MsgBox("" & Chr(160) & "" & Chr(160) & "" & Chr(160) & "", vbInformation, _Fortschritt.Text + Chr(160) + "! " + Application.ProductVersion + Chr(160) + Chr(169) + " 2009 " + Now.Year.ToString + " Jan Beispiel")
    Fortschritt.Close()
    Fortschritt.Dispose()
    End
    Return True
Start:
    ' Status fields are cleared and the form shown before the first entry, since the loop updates
    ' them per file.
    _Fortschritt.lblStatus.Text = ""
    _Fortschritt.staFehler.Text = ""
    _Fortschritt.staPosition.Text = ""
    _Fortschritt.staTime.Text = ""
    _Fortschritt.Status.Text = ""
    _Fortschritt.Visible = True
    _Fortschritt.Text += "! " + Application.ProductVersion
    _Fortschritt.Show()
    _Fortschritt.Refresh()
' "-clip" jumps back to this label, so the loop restarts at index 0 over the new aFiles that the
' clipboard supplied.
tryArg:
    'de:Hauptverarbeitungsschleife
    'en:Main processing loop
    '-----------------------------
    For lCount = 0 To aFiles.GetUpperBound(0)
      ' The loop runs on the UI thread; DoEvents lets the form repaint and react between entries.
      Application.DoEvents()
      'de:Steuerzeichen auswerten
      'en:Evaluate control characters
      '----------------------
      If Left(aFiles(lCount), 1) = "-" OrElse Left(aFiles(lCount), 1) = "+" Then
        ' Compared in lower case, so "-THM" equals "-thm"; an unknown switch matches no case and
        ' is ignored.
        Select Case aFiles(lCount).ToLower
          Case "-bin"
            ' Each action switch appends its description to the form title, so several switches in
            ' one call add several suffixes.
            gAction = pAction.ExportBin
            _Fortschritt.Text += " - nur Bilddaten extrahieren"
          Case "-thm"
            Rem de:EXIF-Vorschaubild extrahieren
            Rem en:Export EXIF thumbnail
            '-------------------
            gAction = pAction.ExportTHM
            _Fortschritt.Text += " - EXIF-Vorschaubild extrahieren"
          Case "-meta"
            gAction = pAction.ExportMeta
            _Fortschritt.Text += " - EXIF-Daten extrahieren"
          Case "+meta"
            gAction = pAction.ImportMeta
            _Fortschritt.Text += " - EXIF-Daten importieren"
          Case "-ignore"
            Rem de:EXIF-Daten aus Bilddatei löschen
            Rem en:Delete EXIF metadata from pictures
            '---------------------
            gAction = pAction.DeleteMeta
            _Fortschritt.Text += " - EXIF-Daten aus Bilddateien löschen"
          Case "-mn"
            Rem de:Die Makernotes aus dem EXIF-Header löschen.
            Rem en:Delete the proprietary manufacturer Makernotes from the EXIF header
            '----------------------------
            gAction = pAction.DeleteMakerNotes
            _Fortschritt.Text += " - Factory MakerNotes aus den EXIF-Daten löschen"
          ' Does not change how files are processed; it only stops reported errors from turning
          ' into a False result at the end of Main.
          Case "-raus"
            Rem de:Nach der ersten Fehlermeldung nicht anhalten
            Rem en:Don`t stop by the first occuring error
            '-------------
            bErrStop = False
          ' Repair runs all its repair steps and, seeing gAction = Rotate, additionally calls
          ' ExifRotate before writing.
          Case "-rotate"
            Rem de:EXIF-Orientation auswerten und die Bilddatei physikalisch drehen.
            Rem en:Straighten the picture by physically rotating it according to the EXIF-Orientation
            '-------------------
            gAction = pAction.Rotate
            _Fortschritt.Text += " - EXIF-Orientation, Drehungen durchführen"
          Case "-clip"
            '-clip
            strClip = My.Computer.Clipboard.GetText
            If strClip.Length > 0 Then
              ' Text entries are separated by Chr(160), the non-breaking space, so "a.jpg" &
              ' Chr(160) & "b.jpg" yields two entries; the rest of the original argument list is
              ' not visited after the restart.
              aFiles = Split(strClip, Chr(160))
              GoTo tryArg
            Else
              With My.Computer.Clipboard.GetFileDropList
                ' An empty drop list gives ReDim aFiles(-1), an empty array, so the restarted loop
                ' does nothing.
                ReDim aFiles(.Count - 1)
                For lClip = 0 To aFiles.GetUpperBound(0)
                  aFiles(lClip) = .Item(lClip)
                Next
              End With
              lStart = -1
              GoTo tryArg
            End If
          Case ""
            lStart = -1
            bStatus = True
            _Fortschritt.staFehler.Text = ""
            Select Case gAction
              Case pAction.ExportBin
                _Fortschritt.Text += ""
              Case pAction.Repair
                _Fortschritt.Text += ""
              Case pAction.Rotate
                _Fortschritt.Text += ""
              Case pAction.ExportTHM
                _Fortschritt.Text += ""
              Case pAction.ExportMeta
                _Fortschritt.Text += ""
              Case pAction.ImportMeta
                _Fortschritt.Text += ""
              Case pAction.DeleteMeta
                _Fortschritt.Text += ""
              Case pAction.DeleteMakerNotes
                _Fortschritt.Text += ""
            End Select
            _Fortschritt.Visible = True
            _Fortschritt.Show()
            _Fortschritt.Refresh()
        End Select
        Rem de:Kein Steuerzeichen --> kann ein richtiger Dateiname sein.
        Rem en:No control character -> might be a file
        '---------------------
      ElseIf My.Computer.FileSystem.FileExists(aFiles(lCount)) Then
        _Fortschritt.txtStatus.AppendText(My.Computer.FileSystem.GetName(aFiles(lCount)))
        ' The first file of a run sets the progress maximum to the number of entries from it to
        ' the end; with five entries and the first file at index 1 the maximum is (4 - 1) + 1 = 4,
        ' and switches in that range also count.
        If lStart = -1 Then
          lStart = lCount
          _Fortschritt.ProgressBar.Maximum = (UBound(aFiles) - lStart) + 1
        End If
        _Fortschritt.lblStatus.Text = My.Computer.FileSystem.GetName(aFiles(lCount))
        _Fortschritt.Refresh()
        ' Timer gives seconds since midnight as a Double; the difference is the time spent on this
        ' one file, rounded to four decimals below.
        dStart = DateAndTime.Timer
        ' Same dispatch as in the directory branch; both must be changed together when an action
        ' is added.
        Select Case gAction
          Case pAction.ExportBin
            ExportBin(aFiles(lCount))
          Case pAction.Repair, pAction.Rotate
            Repair(aFiles(lCount))
          Case pAction.ExportTHM
            Rem de:EXIF-Vorschaubild extrahieren
            Rem en:Export EXIF thumbnail
            '--------------------
            ExportTHM(aFiles(lCount))
          Case pAction.ExportMeta
            ExportMeta(aFiles(lCount))
          Case pAction.ImportMeta
            ImportMeta(aFiles(lCount))
          Case pAction.DeleteMeta
            Rem de:EXIF-Daten aus Bilddatei löschen
            Rem en:Delete EXIF metadata from picture files
            '--------------------
            DeleteMeta(aFiles(lCount))
          Case pAction.DeleteMakerNotes
            Rem de:MakerNotes aus dem EXIF-Header löschen
            Rem en:Delete MakerNotes from EXIF
            '---------------------
            DeleteMakerNotes(aFiles(lCount))
        End Select
        dEnd = DateAndTime.Timer
        _Fortschritt.txtStatus.AppendText(Chr(160) + "! " + Math.Round(dEnd - dStart, 4).ToString + "Sekunden")
        _Fortschritt.txtStatus.Refresh()
        _Fortschritt.ProgressBar.PerformStep()
        _Fortschritt.ProgressBar.Refresh()
        ' Shows position, maximum and percentage; with lStart = 1, lCount = 3 and maximum 4 the
        ' position is 3 and the percentage Math.Round(3 / 4 * 100, 0) = 75.
        _Fortschritt.staPosition.Text = (lCount - lStart + 1).ToString() + "; " + CStr(_Fortschritt.ProgressBar.Maximum) + ")" + Math.Round((lCount - lStart + 1) / _Fortschritt.ProgressBar.Maximum * 100, 0).ToString + "% ("
        _Fortschritt.staTime.Text = Math.Round(dEnd - dStart, 4).ToString + " Sec."
        _Fortschritt.Status.Refresh()
        ' Errors are reported per file, so each block of messages in the text box follows the file
        ' it belongs to.
        FehlerMelden()
        'de:Kann ein Verzeichnis sein.
        'en:Might be a directory
        '---------------------
      ElseIf My.Computer.FileSystem.DirectoryExists(aFiles(lCount)) Then
        Dim strName As String
        Dim lIndex As Integer = 0
        Dim oFiles As ReadOnlyCollection(Of String)
        oFiles = My.Computer.FileSystem.GetFiles(aFiles(lCount), FileIO.SearchOption.SearchTopLevelOnly, "*.jpg",
                                                               "*.jpe",
                                                               "*.jpeg",
                                                               "*.png",
                                                               "*.tiff",
                                                               "*.tif", "*.nef",
                                                                        "*.x3f",
                                                                        "*.erf",
                                                                        "*.raf",
                                                                        "*.orf",
                                                                        "*.dng",
                                                                        "*.defx",
                                                                        "*.rwx",
                                                                        "*.kdc",
                                                                        "*.mrw",
                                                                        "*.gif",
                                                                        "*.bmp")
        ' bStatus starts True and is only ever set True, so each directory restarts the progress
        ' bar at 0 with its own file count as maximum.
        If bStatus Then
          lStart = 0
          _Fortschritt.ProgressBar.Maximum = oFiles.Count
          _Fortschritt.ProgressBar.Value = 0
        End If
        ' lIndex counts the files of this directory from 1 and drives the position and percentage
        ' shown.
        For Each strName In oFiles
          lIndex += 1
          Application.DoEvents()
          _Fortschritt.txtStatus.AppendText(My.Computer.FileSystem.GetName(strName))
          _Fortschritt.lblStatus.Text = My.Computer.FileSystem.GetName(strName)
          _Fortschritt.lblStatus.Refresh()
          _Fortschritt.Status.Refresh()
          dStart = DateAndTime.Timer
          Select Case gAction
            Case pAction.ExportBin
              ExportBin(strName)
            Case pAction.Repair, pAction.Rotate
              Repair(strName)
            Case pAction.ExportTHM
              Rem de:EXIF-Vorschaubild extrahieren
              Rem en:Export EXIF thumbnail
              '--------------------
              ExportTHM(strName)
            Case pAction.ExportMeta
              ExportMeta(strName)
            Case pAction.ImportMeta
              ImportMeta(strName)
            Case pAction.DeleteMeta
              Rem de:EXIF-Daten aus Bilddatei löschen
              Rem en:Delete EXIF metadata from picture files
              '--------------------
              DeleteMeta(strName)
            Case pAction.DeleteMakerNotes
              Rem de:MakerNotes aus dem EXIF-Header löschen
              Rem en:Delete MakerNotes from EXIF
              '---------------------
              DeleteMakerNotes(strName)
          End Select
          dEnd = DateAndTime.Timer
          _Fortschritt.txtStatus.AppendText(Chr(160) + "! " + Math.Round(dEnd - dStart, 4).ToString + "Sekunden")
          _Fortschritt.txtStatus.Update()
          _Fortschritt.ProgressBar.PerformStep()
          _Fortschritt.ProgressBar.Update()
          ' With 8 files, lIndex = 2 shows 2 of 8 and Math.Round(2 / 8 * 100, 0) = 25 percent.
          _Fortschritt.staPosition.Text = lIndex.ToString() + "; " + CStr(_Fortschritt.ProgressBar.Maximum) + ")" + Math.Round(lIndex / _Fortschritt.ProgressBar.Maximum * 100, 0).ToString + "% ("
          _Fortschritt.staTime.Text = Math.Round(dEnd - dStart, 4).ToString + " Sec."
          _Fortschritt.Status.Update()
          FehlerMelden()
        Next
        ' After a directory the run state is reset, so a single file argument that follows starts
        ' a new progress count.
        lStart = -1
        _Fortschritt.ProgressBar.Value = 0
      End If
    Next
    ' After the loop the error container is dropped and the collector thread stopped.
    oDebug = Nothing
    thread.Abort()
    thread = Nothing

    ' Reached with at least one reported error (bDebug) and without "-raus"; then a message box is
    ' shown and False returned.
    If bDebug = True Then
      If bErrStop = True Then
        MsgBox("Funktion verweigert!" + vbLf + "Die Debug.GUI Funktionslizens wurde entwendet. Ohne geht es nicht!",
        vbInformation, "LorveRia Sowjet")
        Return False
      End If
    End If

    Return True
  End Function
  ''' <summary>
  ''' Forces a full garbage collection every two seconds; the loop has no exit condition and ends
  ''' only when Main aborts the thread.
  ''' </summary>
  Public Sub GarbageCollection()
    While True
      GC.Collect()
      System.Threading.Thread.Sleep(2000)
    End While
  End Sub
  'de:Die <Error>-Structure abarbeiten/auswerten/anzeigen
  'en:Work off/out/out the <Error>-Structure 
  '-----------------------------------------
  Private Sub FehlerMelden()
    Dim lCount As Integer
    If oDebug.Count() > 0 Then
      If oDebug.Count() > 0 Then
        _Fortschritt.staFehler.Text = "Anzahl der Fehler: " + CStr(oDebug.Count())
        _Fortschritt.Status.Refresh()
        For lCount = 0 To oDebug.Count() - 1
          ' Hex turns the ErrCode number into hexadecimal text, e.g. ExportBinFailure = 4 gives
          ' "4h" and ReadOnly = 10 gives "Ah".
          _Fortschritt.txtStatus.AppendText(Hex(oDebug.Item(lCount).Number) + "h; " + oDebug.Item(lCount).Description + "")
          _Fortschritt.txtStatus.AppendText("(" + oDebug.Item(lCount).Creator + ") " + oDebug.Item(lCount).Cause.ToString + (Chr(160) & "!" & Chr(65)))
        Next
        _Fortschritt.txtStatus.AppendText("")
        _Fortschritt.txtStatus.Refresh()
      Else
        _Fortschritt.staFehler.Text = ""
        _Fortschritt.Status.Refresh()
      End If
      ' Clearing here makes the next file report only its own errors, so the count in staFehler is
      ' per file, not per run.
      oDebug.Clear()
      ' Remains True for the rest of the run; Main uses it to decide its return value.
      bDebug = True
    End If
  End Sub
  ''' <summary>
  ''' Copies the command-line arguments into a plain array; with no arguments ReDim command(-1)
  ''' produces an empty array, which Main tests via Length.
  ''' </summary>
  Private Function commandfiles() As String()
    Dim command() As String
    Dim args As ReadOnlyCollection(Of String)
    args = My.Application.CommandLineArgs
    ReDim command(args.Count - 1)
    Dim count As Integer
    For count = 0 To args.Count - 1
      command(count) = args.Item(count)
    Next
    Return command
  End Function
  'de:MakerNotes aus dem EXIF-Header löschen
  'en:Delete MakerNotes from EXIF
  ''-------------------------------
  Private Sub DeleteMakerNotes(ByVal Bild As String)
    Static sCreator As String = ""
    Select Case (IO.Path.GetExtension(Bild)).ToLower
      Case ".jpg", "*ŷɪͬ", ".tif", "*Ůɲͮ", "*ũɲͲ", ".jpeg"
        Using objBild As New RenraRia.Picture.Picture(Bild, False)
          ' Unreadable files and unrecognised formats are reported and end the method before
          ' anything is changed.
          Select Case objBild.ImageType
            Case RenraRia.Picture.Type.IOError
              oDebug.Add(ErrCode.IOError, ErrText(ErrCode.IOError), sCreator, Bild)
              Exit Sub
            Case RenraRia.Picture.Type.Nothing
              oDebug.Add(ErrCode.UnknownError, ErrText(ErrCode.UnknownError), sCreator, Bild)
              Exit Sub
          End Select
          ' A read-only picture is reported under the UnknownError code and left untouched.
          If objBild.IsReadOnly = True Then
            oDebug.Add(ErrCode.UnknownError, ErrText(ErrCode.UnknownError), sCreator, Bild)
            Exit Sub
          End If
          If objBild.HasExif(False) = True Then
            Dim oData As RenraRia.Picture.Tiff = objBild.ExifObject
            Dim oDir As RenraRia.Picture.IFD = oData.GetIFDByDef(RenraRia.Picture.IFDPos.ExifIFD)
            ' Without an Exif sub-IFD or without a MakerNotes tag the file is not rewritten and no
            ' error is recorded.
            If oDir Is Nothing Then Exit Sub
            If oDir.TagExists(RenraRia.Picture.ExifTag.MakerNotes) = False Then Exit Sub
            oDir.TagDelete(RenraRia.Picture.ExifTag.MakerNotes)
            oDir.TagDelete(RenraRia.Picture.ExifTag.MSOffsetMakerNotes)
            oDir.TagDelete(RenraRia.Picture.ExifTag.MSPadding)
            ' Backup name is the full original name plus ".~ab8", e.g. "a.jpg" becomes
            ' "a.jpg.~ab8"; the True flag overwrites a backup left from an earlier run.
            Dim strTemp As String = Bild + ".~ab8"
            Try
              ' A failed move is only recorded; the save below still runs.
              My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
            Catch ex As Exception
              oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
            End Try
            ' On a successful save the backup is deleted; otherwise it is moved back over the
            ' original name.
            If objBild.Save("") = True Then
              Try
                My.Computer.FileSystem.DeleteFile(strTemp)
              Catch ex As Exception
                oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
              End Try
            Else
              Try
                My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
              Catch ex As Exception
                oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
              End Try
            End If
          End If
        End Using
    End Select
  End Sub
  ''' <summary>
  ''' Strips metadata from JPEG files by editing their marker list and from TIFF files by deleting
  ''' tags from the first page, then writes the result using the same backup-and-restore sequence as
  ''' the other writers; other extensions are skipped.
  ''' </summary>
  Private Sub DeleteMeta(ByVal Bild As String)
    Static sCreator As String = ""
    Select Case (IO.Path.GetExtension(Bild)).ToLower
      Case ".jpg", "*ũɲͲ", "*Ůɲͮ", ".jpeg"
        Dim bin As Binary
        bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
        ' A file that cannot be read is skipped without an error entry.
        If bin.ReadFile(Bild, -1) = False Then Exit Sub

        Dim obj As New RenraRia.Picture.JPEG(bin)
        bin = Nothing

        Dim oApp0 As RenraRia.Picture.App0 = obj.App0Read
        Dim bExif As Boolean = False

        ' TypeOf fails when App0Read returns Nothing; then a new App0 segment is written,
        ' otherwise the existing one is kept and only its minor version is set to 2.
        If TypeOf oApp0 Is RenraRia.Picture.App0 Then
          bExif = True
          If oApp0.VersionMinor <> 2 Then
            oApp0.VersionMinor = 2
            obj.App0Write(oApp0)
          End If
        Else
          obj.App0Write(New RenraRia.Picture.App0(Nothing))
        End If

        ' The MarkerDelete calls below pass a first and a last marker type plus an index; the APP2
        ' loop passes a concrete index to remove one marker, the other calls pass -1.
        obj.MergeDHTDQT()
        obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.COM, RenraRia.Picture.JPEG_Marker.DATA, -1)
        obj.ExifDelete()
        obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.APP1, RenraRia.Picture.JPEG_Marker.APP1, -1)
        ' Each APP2 marker whose data starts with the zero-terminated text "MPF" is kept; every
        ' other APP2 marker is deleted.
        Dim oApp2() As RenraRia.Picture.JPEGMarker = obj.Markers(RenraRia.Picture.JPEG_Marker.APP2)
        Dim lApp2 As Integer
        ' Walking from the highest index down keeps the lower indexes valid even if deleting a
        ' marker shifts the ones after it.
        For lApp2 = UBound(oApp2) To 0 Step -1
          Select Case oApp2(lApp2).Data.getASCIIZ(0, 0)
            Case "MPF"
            Case Else
              obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.APP2, RenraRia.Picture.JPEG_Marker.APP2, lApp2)
          End Select
        Next
        ReDim oApp2(-1)
        oApp2 = Nothing
        ' APP4 through APP15 are removed in one call before the remaining markers are sorted.
        obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.APP4, RenraRia.Picture.JPEG_Marker.APP15, -1)
        obj.MarkerSort()
        Dim strTemp As String = Bild + ".~ab8"

        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try

        ' obj.Data() builds the file bytes from the edited structure; the TypeOf test below treats
        ' a Nothing result as a failed write and restores the backup.
        bin = obj.Data()

        If TypeOf bin Is Binary AndAlso bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing

      ' TIFF files keep their image data; only the listed tags of page 0 are deleted, including
      ' the pointers to the Exif and GPS sub-IFDs, so other pages are not changed.
      Case ".tif"
        Dim bin As Binary
        bin = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        ' 42 is the identifier a standard TIFF header carries.
        Dim obj As New RenraRia.Picture.Tiff(bin, 42, "PŪɤͧ", True, Nothing, Nothing, Nothing)
        bin = Nothing
        Dim dir As RenraRia.Picture.IFD = obj.Page(0)
        dir.TagDelete(RenraRia.Picture.ExifTag.ExifIFDPointer)
        dir.TagDelete(RenraRia.Picture.ExifTag.PrintIM)
        dir.TagDelete(RenraRia.Picture.ExifTag.IPTCNAA)
        dir.TagDelete(RenraRia.Picture.ExifTag.IPTCNAA2)
        dir.TagDelete(RenraRia.Picture.ExifTag.XMP)
        dir.TagDelete(RenraRia.Picture.ExifTag.XPAuthor)
        dir.TagDelete(RenraRia.Picture.ExifTag.XPComment)
        dir.TagDelete(RenraRia.Picture.ExifTag.ImageDescription)
        dir.TagDelete(RenraRia.Picture.ExifTag.XPKeyWord)
        dir.TagDelete(RenraRia.Picture.ExifTag.XPTheme)
        dir.TagDelete(RenraRia.Picture.ExifTag.XPTitle)
        dir.TagDelete(RenraRia.Picture.ExifTag.MSOffsetMakerNotes)
        dir.TagDelete(RenraRia.Picture.ExifTag.MSPadding)
        dir.TagDelete(RenraRia.Picture.ExifTag.Software)
        dir.TagDelete(RenraRia.Picture.ExifTag.Artist)
        dir.TagDelete(RenraRia.Picture.ExifTag.Copyright)
        dir.TagDelete(RenraRia.Picture.ExifTag.GPSInfoIFDPointer)
        dir = Nothing
        Dim strTemp As String = Bild + ".~ab8"

        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try

        bin = obj.Data()
        If bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
    End Select
  End Sub
  ''' <summary>
  ''' Checks the file type, opens the picture and calls ExportExifToFile after normalising the GPS
  ''' tags in its Exif data; every failure is recorded in oDebug rather than thrown.
  ''' </summary>
  Private Sub ExportBin(ByVal Bild As String)
    Static sCreator As String = ""
    ' Files that fail TestFileType are reported as FileFormatUnknown without being opened.
    If RenraRia.Picture.Picture.TestFileType(Bild) = True Then
      Using obj As New RenraRia.Picture.Picture(Bild, False)
        Select Case obj.ImageType
          Case RenraRia.Picture.Type.IOError
            oDebug.Add(ErrCode.IOError, ErrText(ErrCode.IOError), sCreator, Bild)
            Exit Sub
          Case RenraRia.Picture.Type.Nothing
            oDebug.Add(ErrCode.UnknownError, ErrText(ErrCode.UnknownError), sCreator, Bild)
            Exit Sub
        End Select
        ' GPS values are normalised on the in-memory Exif object before the export call;
        ' obj.ExifObject may be Nothing, which NormalizeGPS accepts.
        NormalizeGPS(obj.ExifObject)
        If obj.ExportExifToFile = False Then oDebug.Add(ErrCode.ExportBinFailure, ErrText(ErrCode.ExportBinFailure), sCreator, Bild)
      End Using
    Else
      oDebug.Add(ErrCode.FileFormatUnknown, ErrText(ErrCode.FileFormatUnknown), sCreator, Bild)
    End If
  End Sub
  '-------------------------------
  Private Sub ExportTHM(ByVal Bild As String)
    Static sCreator As String = ""
    If RenraRia.Picture.Picture.TestFileType(Bild) Then
      Using obj As New RenraRia.Picture.Picture(Bild, False)
        NormalizeGPS(obj.ExifObject)
        Select Case obj.ImageType
          Case RenraRia.Picture.Type.IOError
            oDebug.Add(ErrCode.IOError, ErrText(ErrCode.IOError), sCreator, Bild)
            Exit Sub
          Case RenraRia.Picture.Type.Nothing
            oDebug.Add(ErrCode.UnknownError, ErrText(ErrCode.UnknownError), sCreator, Bild)
            Exit Sub
        End Select
        If obj.ExportTHM() = False Then oDebug.Add(ErrCode.ExportTHMFailure, ErrText(ErrCode.ExportTHMFailure), sCreator, Bild)
      End Using
    Else
      oDebug.Add(ErrCode.FileFormatUnknown, ErrText(ErrCode.FileFormatUnknown), sCreator, Bild)
    End If
  End Sub
  ''' <summary>
  ''' Same sequence as ExportTHM but calls ExportMetaToFile; failures are recorded as
  ''' ExportMetaFailure.
  ''' </summary>
  Private Sub ExportMeta(ByVal Bild As String)
    Static sCreator As String = ""
    If RenraRia.Picture.Picture.TestFileType(Bild) = True Then
      Using obj As New RenraRia.Picture.Picture(Bild, False)
        NormalizeGPS(obj.ExifObject)
        Select Case obj.ImageType
          Case RenraRia.Picture.Type.IOError
            oDebug.Add(ErrCode.IOError, ErrText(ErrCode.IOError), sCreator, Bild)
            Exit Sub
          Case RenraRia.Picture.Type.Nothing
            oDebug.Add(ErrCode.UnknownError, ErrText(ErrCode.UnknownError), sCreator, Bild)
            Exit Sub
        End Select
        If obj.ExportMetaToFile = False Then oDebug.Add(ErrCode.ExportMetaFailure, ErrText(ErrCode.ExportMetaFailure), sCreator, Bild)
      End Using
    Else
      oDebug.Add(ErrCode.FileFormatUnknown, ErrText(ErrCode.FileFormatUnknown), sCreator, Bild)
    End If
  End Sub
  ''' <summary>
  ''' Reads GPS latitude and longitude as decimal degrees, folds values above 360 back into range
  ''' and stores each again as three unsigned rationals for degrees, minutes and seconds. Any
  ''' exception while handling one of the two tags, including a missing tag, deletes that tag.
  ''' Changes stay in the passed Tiff object until the caller writes it.
  ''' </summary>
  Private Sub NormalizeGPS(ByVal obj As RenraRia.Picture.Tiff)
    If obj Is Nothing Then Exit Sub
    Dim dir As RenraRia.Picture.IFD = obj.GetIFDByDef(RenraRia.Picture.IFDPos.GPSIFD)
    If dir Is Nothing Then Exit Sub
    ' A missing tag gives Nothing, for which TagToDegrees throws ArgumentNullException, so the
    ' Catch runs.
    Dim positionTag As RenraRia.Picture.IFDTag = dir.Tag(CType(RenraRia.Picture.GPSTag.Latitude, RenraRia.Picture.ExifTag))
    Dim degrees As Double
    Try
      degrees = TagToDegrees(positionTag)
      ' Keeps the fraction and reduces the whole part modulo 360: 370.5 gives big = 370, small =
      ' 10 and 10.5. The other branch leaves values from 0 up to below 360 unchanged, e.g. 48.5 +
      ' 48 - 48 = 48.5; exactly 360 matches neither branch.
      If degrees > 360 Then
        Dim big As Long = Math.Truncate(degrees)
        Dim small As Long = big Mod 360
        degrees = degrees - big + small
      ElseIf degrees < 360 Then
        Dim big As Long = Math.Truncate(degrees)
        Dim small As Long = big Mod 360
        degrees = degrees + big - small
      End If
      ' The tag is rebuilt as RATIONAL; a negative value, possible with signed input types, makes
      ' CUInt in DegreesToRationals throw, so the Catch deletes the tag.
      positionTag = New RenraRia.Picture.IFDTag(CType(RenraRia.Picture.GPSTag.Latitude, RenraRia.Picture.ExifTag), DegreesToRationals(degrees), Nothing, Nothing, RenraRia.Picture.TIFF_IFDType.RATIONAL)
      dir.TagAdd(positionTag)
    Catch
      dir.TagDelete(CType(RenraRia.Picture.GPSTag.Latitude, RenraRia.Picture.ExifTag))
    End Try
    ' Longitude goes through the same steps as latitude, independently; a failure here does not
    ' undo the latitude change.
    positionTag = dir.Tag(CType(RenraRia.Picture.GPSTag.Longitude, RenraRia.Picture.ExifTag))
    Try
      degrees = TagToDegrees(positionTag)
      If degrees > 360 Then
        Dim big As Long = Math.Truncate(degrees)
        Dim small As Long = big Mod 360
        degrees = degrees - big + small
      ElseIf degrees < 360 Then
        Dim big As Long = Math.Truncate(degrees)
        Dim small As Long = big Mod 360
        degrees = degrees + big - small
      End If
      positionTag = New RenraRia.Picture.IFDTag(CType(RenraRia.Picture.GPSTag.Longitude, RenraRia.Picture.ExifTag), DegreesToRationals(degrees), Nothing, Nothing, RenraRia.Picture.TIFF_IFDType.RATIONAL)
      dir.TagAdd(positionTag)
    Catch
      dir.TagDelete(CType(RenraRia.Picture.GPSTag.Longitude, RenraRia.Picture.ExifTag))
    End Try
  End Sub
  ''' <summary>
  ''' Converts a degrees/minutes/seconds tag of any integer or rational TIFF type to decimal degrees
  ''' by adding element x divided by 60^x: rationals 48/1, 30/1, 36/1 give 48 + 30/60 + 36/3600 =
  ''' 48.51. A one-element tag counts as degrees only, other value types return 0, and Nothing
  ''' throws ArgumentNullException.
  ''' </summary>
  Private Function TagToDegrees(ByVal tmp As RenraRia.Picture.IFDTag) As Double
    Dim lng As Double = 0
    Dim mult As Integer = 1
    Dim x As Integer
    If tmp IsNot Nothing Then
      Select Case tmp.ValueType
        Case RenraRia.Picture.TIFF_IFDType.BYTE
          Dim val() As Byte
          ' With Length 1 the value is a single scalar rather than an array, so it is wrapped into
          ' a one-element array before the shared loop.
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, Byte)
          Else
            val = CType(tmp.Value, Byte())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            ' mult is an Integer; a sixth element would raise it to 60^6, beyond Int32, and throw
            ' OverflowException, which NormalizeGPS catches.
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.SBYTE
          Dim val() As SByte
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, SByte)
          Else
            val = CType(tmp.Value, SByte())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.SHORT
          Dim val() As UInt16
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, UInt16)
          Else
            val = CType(tmp.Value, UInt16())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.SSHORT
          Dim val() As Int16
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, Int16)
          Else
            val = CType(tmp.Value, Int16())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.LONG
          Dim val() As UInt32
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, UInt32)
          Else
            val = CType(tmp.Value, UInt32())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.SLONG
          Dim val() As Int32
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, Int32)
          Else
            val = CType(tmp.Value, Int32())
          End If
          For x = 0 To val.GetUpperBound(0)
            lng += val(x) / mult
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.RATIONAL
          Dim val() As RenraRia.Types.Bruch_UINT
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, RenraRia.Types.Bruch_UINT)
          Else
            val = CType(tmp.Value, RenraRia.Types.Bruch_UINT())
          End If
          For x = 0 To val.GetUpperBound(0)
            ' A rational with denominator 0 adds nothing but still advances mult, so the next
            ' element keeps its minutes or seconds weight.
            If val(x).Denominator <> 0 Then
              lng += (val(x).ToDouble / mult)
            End If
            mult *= 60
          Next
        Case RenraRia.Picture.TIFF_IFDType.SRATIONAL
          Dim val() As RenraRia.Types.Bruch_INT
          If tmp.Length = 1 Then
            ReDim val(0)
            val(0) = CType(tmp.Value, RenraRia.Types.Bruch_INT)
          Else
            val = CType(tmp.Value, RenraRia.Types.Bruch_INT())
          End If
          For x = 0 To val.GetUpperBound(0)
            If val(x).Denominator <> 0 Then
              lng += (val(x).ToDouble / mult)
            End If
            mult *= 60
          Next
      End Select
    Else
      Throw New ArgumentNullException("tmp")
    End If
    Return lng
  End Function
  ''' <summary>
  ''' Splits decimal degrees into whole degrees, whole minutes and seconds rounded to four decimals:
  ''' 48.51 gives 48, then 0.51 * 60 = 30.6 so 30 minutes, then 0.6 * 60 = 36 seconds. CUInt throws
  ''' for negative values, and the Catch in NormalizeGPS then drops the tag.
  ''' </summary>
  Private Function DegreesToRationals(ByVal lng As Double) As RenraRia.Types.Bruch_UINT()
    Dim val(2) As RenraRia.Types.Bruch_UINT
    Dim x As Integer
    For x = 0 To 1
      Dim whole As UInteger = CUInt(Math.Truncate(lng))
      val(x) = New RenraRia.Types.Bruch_UINT(whole)
      lng -= whole
      lng *= 60
    Next
    ' Rounding to four decimals removes floating-point residue from the two subtractions, e.g.
    ' 35.99999999 becomes 36.
    lng = Math.Round(lng, 4)
    val(2) = New RenraRia.Types.Bruch_UINT(lng)
    Return val
  End Function
  '-------------------------------
  Private Sub Repair(ByVal Bild As String)
    Static sCreator As String = ""
    Select Case (IO.Path.GetExtension(Bild)).ToLower
      Case ".jpg", ".jpeg", "*ũɲͲ", "nŲɮ"
        Dim bin As Binary
        bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        Dim obj As New RenraRia.Picture.JPEG(bin)
        ' A JPEG whose structure fails Init is skipped without an error entry.
        If obj.Init = False Then Exit Sub

        bin = Nothing
        NormalizeGPS(obj.ExifObject())
        Dim oApp13 As RenraRia.Picture.App13 = obj.App13Read()

        ' Only the App13 tags "2#120" and "2#195" may survive; "2#120" is kept only when IPTC
        ' parsed from obj.IPTCData holds at least one entry, and every other tag is deleted. The
        ' segment is written back only if it is marked dirty.
        If TypeOf (oApp13) Is RenraRia.Picture.App13 Then
          Dim strAry() As String = oApp13.Tags
          Dim i As Integer
          Dim oIPTC As IPTC
          For i = 0 To strAry.GetUpperBound(0)
            Select Case strAry(i)
              Case "2#120"
                oIPTC = New IPTC(obj.IPTCData, Nothing)
                If oIPTC.Count = 0 Then oApp13.TagDelete(strAry(i))
                oIPTC = Nothing
              Case "2#195"
              Case Else
                oApp13.TagDelete(strAry(i))
            End Select
          Next
          If oApp13.Dirty = True Then obj.App13Write(oApp13)
          oApp13 = Nothing
        End If

        Dim oApp0 As RenraRia.Picture.App0 = obj.App0Read
        Dim bExif As Boolean = False
        ' A missing App0 segment leaves bExif False, which the IPTC test further down depends on.
        If TypeOf oApp0 Is RenraRia.Picture.App0 Then
          bExif = True
          If oApp0.VersionMinor <> 2 Then
            oApp0.VersionMinor = 2
            obj.App0Write(oApp0)
          End If
        End If
        ' APP12, APP14 and comment segments are removed whenever present.
        If obj.MarkerExists(RenraRia.Picture.JPEG_Marker.APP12) = True Then obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.APP12, RenraRia.Picture.JPEG_Marker.DATA, -1)
        If obj.MarkerExists(RenraRia.Picture.JPEG_Marker.APP14) = True Then obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.APP14, RenraRia.Picture.JPEG_Marker.DATA, -1)
        If obj.MarkerExists(RenraRia.Picture.JPEG_Marker.COM) = True Then obj.MarkerDelete(RenraRia.Picture.JPEG_Marker.COM, RenraRia.Picture.JPEG_Marker.DATA, -1)
        ' Duplicate DHT or DQT segments are merged; if both kinds are duplicated, MergeDHTDQT runs
        ' twice.
        If obj.Markers(RenraRia.Picture.JPEG_Marker.DHT).Length > 1 Then obj.MergeDHTDQT()
        If obj.Markers(RenraRia.Picture.JPEG_Marker.DQT).Length > 1 Then obj.MergeDHTDQT()
        ' A picture with IPTC but no App0 segment is marked dirty.
        If obj.HasIPTC And bExif = False Then obj.Dirty = True

        ' Rotation runs last, after all cleanup, on the already repaired structure.
        Select Case gAction
          Case pAction.Rotate
            obj.ExifRotate()
        End Select
        Dim strTemp As String = Bild + ".~ab8"
        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try
        bin = obj.Data()

        If TypeOf bin Is Binary AndAlso bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
      ' TIFF repair only normalises GPS tags on the whole structure and optionally rotates; the
      ' file is then rewritten.
      Case ".tif"
        Dim bin As Binary
        bin = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        Dim obj As New RenraRia.Picture.Tiff(bin, 42, "PŪɤͧ", True, Nothing, Nothing, Nothing)
        If obj.Init = False Then Exit Sub
        bin = Nothing
        NormalizeGPS(obj)
        Select Case gAction
          Case pAction.Rotate
            obj.ExifRotate()
        End Select
        Dim strTemp As String = Bild + ".~ab8"
        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try
        bin = obj.Data()

        If bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
      ' This format is parsed as a TIFF structure with header identifier 20306, then written with
      ' identifier 42 under the same name with ".tif", so "x.p2e" becomes "x.tif". Only a direct
      ' file argument reaches this case, because the directory search does not list this
      ' extension.
      Case ".p2e"
        Dim bin As Binary
        bin = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        Dim obj As New RenraRia.Picture.Tiff(bin, 20306, "LŰɧ", True, Nothing, Nothing, Nothing)
        If obj.Init = False Then Exit Sub
        bin = Nothing
        Dim strTemp As String = Bild + ".~ab8"
        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try
        obj.IDNumber = 42
        bin = obj.Data()
        ' From here Bild names the new ".tif" file; the backup still carries the original name
        ' plus ".~ab8" and is deleted after a successful write, so the original file is removed.
        Bild = IO.Path.ChangeExtension(Bild, ".tif")

        If bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
    End Select
  End Sub
  ''' <summary>
  ''' Replaces metadata of a JPEG or TIFF picture from sidecar files of the same base name: for
  ''' "a.jpg" it looks for "a.iptc", "a.xmp" and "a.exif" in the same folder. Missing or unreadable
  ''' sidecars are skipped, and the picture is rewritten through the backup sequence even when none
  ''' was found.
  ''' </summary>
  Private Sub ImportMeta(ByVal Bild As String)
    Static sCreator As String = ""
    Dim Datei, ext As String
    ext = IO.Path.GetExtension(Bild)
    ' Datei is the full path minus the extension; a name without extension gives an empty ext and
    ' keeps the whole path.
    Datei = Left(Bild, Bild.Length - ext.Length)
    Select Case ext.ToLower
      Case ".jpg", "*ŷɪͬ", "*Ůɲͮ", "*ũɲͲ", ".jpeg"
        Dim bin As Binary
        bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        Dim obj As New RenraRia.Picture.JPEG(bin)
        If obj.Init = False Then Exit Sub
        bin = Nothing
        If My.Computer.FileSystem.FileExists(Datei + ".iptc") Then
          bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".iptc", -1) = True Then
            obj.IPTCData = bin
          End If
          bin = Nothing
        End If
        If My.Computer.FileSystem.FileExists(Datei + ".xmp") Then
          bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".xmp", -1) = True Then
            obj.XMPData = bin
          End If
          bin = Nothing
        End If
        If My.Computer.FileSystem.FileExists(Datei + ".exif") Then
          bin = New Binary(Nothing, Nothing, "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".exif", -1) = True Then
            ' Existing Exif is deleted before the import; the first 6 bytes of the .exif file are
            ' skipped and the rest parsed as a TIFF structure with identifier 42.
            obj.ExifDelete()
            obj.ExifImport(New RenraRia.Picture.Tiff(bin.getSubBinary(6, -1, "AŻɫͧ", Nothing), 42, "AŻɫͧ", True, Nothing, Nothing, Nothing))
            ' GPS tags are normalised on the imported Exif data inside the picture, not in the
            ' sidecar file.
            NormalizeGPS(obj.ExifObject())
          End If
          bin = Nothing
        End If
        Dim strTemp As String = Bild + ".~ab8"
        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try
        bin = obj.Data()

        If TypeOf bin Is Binary AndAlso bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
      ' Same import for TIFF, but ExifImport receives the target's identifier and further
      ' arguments in addition to the parsed sidecar.
      Case ".tif"
        Dim bin As Binary
        bin = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
        If bin.ReadFile(Bild, -1) = False Then Exit Sub
        Dim obj As New RenraRia.Picture.Tiff(bin, 42, "PŪɤͧ", True, Nothing, Nothing, Nothing)
        If obj.Init = False Then Exit Sub
        bin = Nothing
        If My.Computer.FileSystem.FileExists(Datei + ".iptc") Then
          bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".iptc", -1) = True Then
            obj.IPTCData = bin
          End If
          bin = Nothing
        End If
        If My.Computer.FileSystem.FileExists(Datei + ".xmp") Then
          bin = New Binary(Nothing, "OŌ", "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".xmp", -1) = True Then
            obj.XMPData = bin
          End If
          bin = Nothing
        End If
        If My.Computer.FileSystem.FileExists(Datei + ".exif") Then
          bin = New Binary(Nothing, "Kň", "", BinaryCharSet.Default, -1)
          If bin.ReadFile(Datei + ".exif", -1) = True Then
            obj.ExifDelete()
            obj.ExifImport(New RenraRia.Picture.Tiff(bin.getSubBinary(6, -1, "AŻɫͧ", Nothing), 42, "AŻɫͧ", True, Nothing, Nothing, Nothing), 42, "PŪɤͧ", True)
            NormalizeGPS(obj.ExifObject())
          End If
          bin = Nothing
        End If
        Dim strTemp As String = Bild + ".~ab8"
        Try
          My.Computer.FileSystem.MoveFile(Bild, strTemp, True)
        Catch ex As Exception
          oDebug.Add(ErrCode.BackupCreateFailure, ErrText(ErrCode.BackupCreateFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
        End Try
        bin = obj.Data()

        If TypeOf bin Is Binary AndAlso bin.WriteFile(Bild) = True Then
          Try
            My.Computer.FileSystem.DeleteFile(strTemp)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupDeleteFailure, ErrText(ErrCode.BackupDeleteFailure) & Chr(160) & "! " & ex.Message, sCreator, strTemp)
          End Try
        Else
          Try
            My.Computer.FileSystem.MoveFile(strTemp, Bild, True)
          Catch ex As Exception
            oDebug.Add(ErrCode.BackupRestoreFailure, ErrText(ErrCode.BackupRestoreFailure) & Chr(160) & "! " & ex.Message, sCreator, Bild)
          End Try
        End If
        bin = Nothing
        obj = Nothing
    End Select
  End Sub
End Module
