' Lets the user pick one or more drawing or model files in a file dialog and passes the choice to
' another program through GetDirectoryFileNames.txt in the program's folder. Main starts the
' dialog in the folder and filter saved by the last run. On OK it writes a count header and the
' paths, then saves the new folder and filter. On cancel it writes only a cancel header. Write
' errors appear in a message box rather than being raised.
Imports System.Console


Module Module1

''' <summary>
''' File dialogs need a single-threaded apartment, so without this attribute ShowDialog throws.
''' </summary>
<STAThread()> _
Sub Main()

    Dim ofd As New OpenFileDialog
    Dim j As Integer
    Dim FI As String
    Dim FileNumber, SeparatorIndex As Short
    Dim CurrentLocation As String = AppDomain.CurrentDomain.BaseDirectory
    ofd.Title = "Select File(s) to be opened"
    ' On the first run no setting exists, so the dialog falls back to the program's folder.
    ofd.InitialDirectory = GetSetting("GetDirectory", _
        "SaveSetting", "InitialDirectory", CurrentLocation)
    ' The filter string alternates description and pattern, separated by bars, with no bar
    ' after the last pair.
    FI = "All files (*.*)|*.*|" & _
         "CKD files (*.ckd)|*.ckd|"
    FI = FI & "CKT files (*.ckt)|*.ckt|" & _
         "DWG files (*.dwg)|*.dwg|"
    FI = FI & "DXF files (*.dxf)|*.dxf|" & _
        "IGES files (*.igs)|*.igs|"
    FI = FI & "KXL files (*.kxl)|*.kxl|" & _
        "Parasolid files (*.x_t)|*.x_t|"
    FI = FI & "SAT files (*.sat)|*.sat|" & _
        "STEP files (*.stp)|*.stp|"
    FI = FI & "STL files (*.stl)|*.stl"

    ofd.Filter = FI
    ' FilterIndex is 1-based, so the default "1" selects All files.
    ofd.FilterIndex = CInt(GetSetting("GetDirectory", "SaveSetting", _
           "FilterIndex", "1"))
    ofd.Multiselect = True

    If ofd.ShowDialog() = DialogResult.OK Then
        Try
            FileNumber = FreeFile()
            FileOpen(FileNumber, CurrentLocation & "GetDirectoryFileNames.txt", _
                OpenMode.Output)
            ' "0 N" marks success and gives the count. For example, three files give UBound 2
            ' and the header "0 3", followed by three path lines.
            PrintLine(FileNumber, "0 " & CStr(UBound(ofd.FileNames) + 1))
            For j = 0 To UBound(ofd.FileNames)
                PrintLine(FileNumber, ofd.FileNames(j))
            Next
            FileClose(FileNumber)
        Catch
            MsgBox("The following error occured:" & vbCrLf & _
            "Error number " & Err.Number & ", " & vbCrLf & _
           "Cause: " & Err.Description, MsgBoxStyle.Critical, _
           "ERROR")
        End Try
        ' The folder comes from the first chosen file: "C:\parts\a.dwg" is cut at the last path
        ' separator (the backslash on Windows) to give "C:\parts". It is saved even if writing
        ' the text file failed.
        FI = ofd.FileNames(0)
        SeparatorIndex = FI.LastIndexOf(IO.Path.DirectorySeparatorChar)
        FI = FI.Substring(0, SeparatorIndex)
        SaveSetting("GetDirectory", "SaveSetting", "InitialDirectory", FI)
        SaveSetting("GetDirectory", "SaveSetting", "FilterIndex", _
                   CStr(ofd.FilterIndex))

    Else
        Try
            FileNumber = FreeFile()
            FileOpen(FileNumber, CurrentLocation & "GetDirectoryFileNames.txt", _
                OpenMode.Output)
            ' The cancel marker keeps the same two-number form, and no paths follow it.
            PrintLine(FileNumber, "-1 0")
            FileClose(FileNumber)
        Catch
            MsgBox("The following error occured:" & vbCrLf & _
            "Error number " & Err.Number & ", " & vbCrLf & _
           "Cause: " & Err.Description, MsgBoxStyle.Critical, _
           "ERROR")
        End Try

    End If

End Sub

End Module
