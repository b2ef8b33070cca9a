''' <summary>
''' The diary: a turn's entries written onto the day's page, buffering, and the diary file.
''' </summary>
Public Class DiaryManagerTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own station location.
    ''' </summary>
    Private ReadOnly Station As New LocationManager.Location With {.Name = "Police station"}

    Public Sub New()
        ' The constructor runs before each test. It sets the handwriting fonts for page layout,
        ' sends the diary file to a fresh temp folder and empties the shared entry list.
        InterfaceManager.HandwritingFont = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontBold = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontLarge = SystemFonts.DefaultFont
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        DiaryManager.DiaryEntries.Clear()
    End Sub

    <Fact>
    Public Sub EntriesOfADayLandOnItsPageByPriorityAndLocation()
        DiaryManager.CreateNewDay()
        ' Entries are added out of order: AlwaysLast, plain, Low at another location, then High.
        ' PrependToBattleResults then adds Inspired. ahead of them.
        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry("Deaths.", Station, DiaryManager.DiaryEntry.DiaryEntryPriorities.AlwaysLast))
        DiaryManager.AddEntry(Station, "Rested", ".")
        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry("Barricaded.", New LocationManager.Location With {.Name = "House"}, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low))
        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry("Fight.", Station, DiaryManager.DiaryEntry.DiaryEntryPriorities.High))
        DiaryManager.PrependToBattleResults(Station, "Inspired.")
        DiaryManager.DoDiaryUpdate()
        DiaryManager.CreateNewDay()
        DiaryManager.AddEntry(Station, "Next day.")
        DiaryManager.DoDiaryUpdate()

        Dim pages = DiaryManager.Renderer.Pages
        ' After the page's first item come the station's name and its entries: Inspired., then the
        ' High entry, then Rested. joined from its two parts, then AlwaysLast. The House entry
        ' follows under its own name.
        Assert.Equal({"Police station", "Inspired.", "Fight.", "Rested.", "Deaths.", "House", "Barricaded."}, pages(pages.Count - 2).Items.Skip(1).Select(Function(i) i.Text))
        Assert.Equal({"Police station", "Next day."}, pages.Last.Items.Skip(1).Select(Function(i) i.Text))
        ' The renderer ends on the last page.
        Assert.Equal(pages.Count - 1, DiaryManager.Renderer.ViewingPageIndex)
    End Sub

    <Fact>
    Public Sub BufferedEntriesWaitForTheFlushAndFollowThoseMadeMeanwhile()
        DiaryManager.BeginDiaryEntryBuffering()
        DiaryManager.AddEntry(Station, "Fought on arrival.")
        DiaryManager.EndDiaryEntryBuffering()
        ' BufferedEntriesExist is already False once buffering ends, even though the entry still
        ' waits for the flush.
        Assert.False(DiaryManager.BufferedEntriesExist)
        DiaryManager.AddEntry(Station, "Arrived.")
        DiaryManager.FlushDiaryEntryBuffer()
        DiaryManager.DoDiaryUpdate()

        ' The flush places the buffered entry after Arrived., even though Arrived. was added
        ' later.
        Assert.Equal({"Arrived.", "Fought on arrival."}, DiaryManager.DiaryEntries.Select(Function(e) DirectCast(e, DiaryManager.StaticDiaryEntry).StaticText))
        Assert.False(DiaryManager.BufferedEntriesExist)
    End Sub

    <Fact>
    Public Sub TheDiaryFileOfAnUpdateImportsBackTheSameEntries()
        GameState.Time.Now = New Date(2013, 10, 5, 23, 0, 0)
        DiaryManager.CreateNewDay()
        ' The text holds a line feed and a trailing space, and the entry carries a tag; all of
        ' these must come back unchanged.
        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry("One." & vbLf & "Two. ", Station, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low) With {.Tag = "S:Ann Lee"})
        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry("Nowhere."))
        DiaryManager.DoDiaryUpdate()
        ' describe joins type, text, priority, tag, location and day. TryCast gives Nothing for
        ' fields an entry type lacks, and String.Join writes those as empty.
        Dim describe = Function(e As DiaryManager.DiaryEntry) String.Join("|", e.GetType.Name, TryCast(e, DiaryManager.StaticDiaryEntry)?.StaticText, e.Priority, e.Tag, e.LocationName, TryCast(e, DiaryManager.DiaryDay)?.Day)
        Dim written = DiaryManager.DiaryEntries.Select(describe).ToList

        ' Import reads the file the update wrote and is expected to replace the entries with its
        ' contents.
        DiaryManager.Import(DiaryManager.DiaryFilePath)

        Assert.Equal(written, DiaryManager.DiaryEntries.Select(describe))
        ' After an import the renderer goes back to the first page.
        Assert.Equal(0, DiaryManager.Renderer.ViewingPageIndex)
    End Sub
End Class
