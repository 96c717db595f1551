Imports System.Xml

Public Class StartTests

    <Fact>
    Public Sub StartRefusesAnUnlicensedMachineInTheErrorDialogAndLog()
        Dim folder = NewFolder()
        SetSetting("ErrorFileLocation", folder)

        ' Main runs under AnswerDialogs so the license dialog is closed and its text kept.
        Dim dialogs = AnswerDialogs(Sub() Resolution.Capture.CaptureGeneric.main())

        Dim message = "This machine (" & Environment.MachineName & ") is not licensed for this application"
        Assert.Single(dialogs)
        Assert.Contains(message, dialogs(0))
        Assert.Contains("License Check", dialogs(0))
        Assert.Contains(message, File.ReadAllText(Path.Combine(folder, "Error.Log")))
        ' After refusal no form is left open.
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Public Sub ErrorLogAppendsEachEntryWithWhereItHappened()
        Dim folder = NewFolder()
        SetSetting("ErrorFileLocation", folder)
        SetSetting("Resolution.Verbose", "False")

        GUI.ResolutionError.detailedError("first", "Reading")
        GUI.ResolutionError.detailedError("second", "Writing")

        Dim log As New XmlDocument
        log.Load(Path.Combine(folder, "Error.Log"))
        Assert.Equal("Capture", log.DocumentElement.Name)
        Dim messages = log.SelectNodes("/Capture/Error/Message").Cast(Of XmlNode)().Select(Function(n) n.InnerText).ToList()
        ' Each message is the text, a space, CRLF, then where it happened.
        Assert.Equal({"first " & vbCrLf & "Reading", "second " & vbCrLf & "Writing"}, messages)

        ' Two logs open on the same file keep each other's entries.
        Dim one As New GUI.RSObject("Error", folder, "Capture"), other As New GUI.RSObject("Error", folder, "Capture")
        one.WriteError("third")
        other.WriteError("fourth")
        log.Load(Path.Combine(folder, "Error.Log"))
        ' Four entries: the two from detailedError plus one from each object, neither overwriting
        ' the other.
        Assert.Equal(4, log.SelectNodes("/Capture/Error").Count)
    End Sub
End Class
