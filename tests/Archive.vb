''' <summary>
''' A scanning program's database for a test, made and read with the sqlite3 tool from the stubs'
''' archive.sql: two planning applications (1001 to process, 1002 processed), one full plans (1003).
''' </summary>
Public Class Archive
    Public ReadOnly Path As String

    Public Sub New(Optional extraSql As String = "")
        Path = IO.Path.Combine(NewFolder(), "archive.mdb")
        Sql(File.ReadAllText("archive.sql") & PlanningRows & extraSql)
    End Sub

    Public Const PlanningRows As String = "
INSERT INTO archive (serialnumber, is_PlanningApplication, fld1, fld2, fld3, fld4, fld5, fld6, created, imagereference, cabfilename, mem01)
  VALUES ('1001', -1, 'Mr', 'Smith', '1 High St', 'Northwind', 'NW1 1AA', 'Single storey rear extension', '2026-12-01 10:00:00', '1001-1.tif', 'F1001.CAB', 'Application form');
INSERT INTO archive (serialnumber, description, drawingnumber, revisionnumber, sheetnumber, created, imagereference, mem01)
  VALUES ('1001', 'Site plan', 'D1', 'b', '2', '2026-12-01 10:00:00', '1001-2.tif', 'Site plan'),
         ('1001', 'Elevations', 'D2', 'a', '1', '2026-12-01 10:00:00', '1001-3.tif', 'Elevations');
INSERT INTO archive (serialnumber, is_PlanningApplication, fld1, fld2, fld3, fld4, fld5, fld6, created, imagereference, cabfilename, processed, SAS_Status, SAS_ToProcess)
  VALUES ('1002', -1, 'Mrs', 'Jones', '2 Low Rd', 'Northwind', 'NW2 2BB', 'Garage conversion', '2026-12-02 11:00:00', '1002-1.tif', 'F1002.CAB', -1, 1, '2026-12-03 09:00:00');
INSERT INTO archive (serialnumber, is_fullplans, APP_SURNAME, created, imagereference)
  VALUES ('1003', -1, 'Brown', '2026-12-04 12:00:00', '1003-1.tif');
"

    Public Function Sql(text As String) As String
        Return Run(Path, text)
    End Function

    ''' <summary>Runs SQL on a database file and returns what sqlite3 prints (rows as a|b|c lines).</summary>
    Public Shared Function Run(database As String, text As String) As String
        Dim info As New ProcessStartInfo("sqlite3", "-cmd "".timeout 5000"" """ & database & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using tool = Process.Start(info)
            tool.StandardInput.Write(text)
            tool.StandardInput.Close()
            Dim output = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Makes a copy of the program's metadata database, changed by the SQL, the one in use.</summary>
    Public Shared Sub UseMetaData(changes As String)
        Dim copy = IO.Path.Combine(NewFolder(), "metadata.mdb")
        File.Copy("metadata.mdb", copy)
        Run(copy, changes)
        SetSetting("Capture.MetaDataBase.Location", copy)
    End Sub
End Class
