''' <summary>
''' Shared name pools, filled once by the shared constructor. GeneratedNames holds every first name
''' handed out in the game played, so GenerateName returns the same one twice in a game only once
''' every first name of that sex has been handed out.
''' </summary>
Public Class RandomNameGenerator
    Public Shared RandomFirstNamesF As New List(Of String)
    Public Shared RandomFirstNamesM As New List(Of String)
    Public Shared RandomLastNames As New List(Of String)
    Public Shared CustomNames As New List(Of String)
    Public Shared GeneratedNames As New List(Of String)

    ''' <summary>
    ''' Path of a names.txt beside the program's executable. Only LoadNameFile reads it;
    ''' InitialiseNames fills the pools from a separate source.
    ''' </summary>
    Private Shared ExternalNameFile As String = Application.StartupPath & "\names.txt"

    ''' <summary>
    ''' Returns each line of the external file that does not start with "//", with blank lines kept,
    ''' in file order. When the file does not exist it returns Nothing rather than an empty list, so
    ''' callers must test for Nothing before using the result.
    ''' </summary>
    Public Shared Function LoadNameFile() As List(Of String)
        Dim Expression As New List(Of String)
        If My.Computer.FileSystem.FileExists(ExternalNameFile) Then
            Dim R As New IO.StreamReader(ExternalNameFile)
            Do Until R.EndOfStream
                Dim temp As String = R.ReadLine
                If Not temp.StartsWith("//") Then Expression.Add(temp)
            Loop
            R.Close()
        Else
            Expression = Nothing
        End If
        Return Expression
    End Function

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the pools are filled before any
    ''' name is generated. Calling InitialiseNames again later appends to the pools, because a
    ''' successful read never clears them.
    ''' </summary>
    Shared Sub New()
        InitialiseNames()
    End Sub
    ''' <summary>
    ''' Draws from the pool for the given sex with no repeat tracking. GenerateName adds the
    ''' once-per-game rule on top of this.
    ''' </summary>
    Public Shared Function GenerateRandomFirstName(ByVal Male As Boolean) As String
        If Male Then
            Return RandomFirstNamesM(Core.RND.Next(RandomFirstNamesM.Count - 1))
        Else
            Return RandomFirstNamesF(Core.RND.Next(RandomFirstNamesF.Count - 1))
        End If
    End Function
    ''' <summary>
    ''' Last names are never recorded in GeneratedNames, so the same surname can come back any
    ''' number of times in a game.
    ''' </summary>
    Public Shared Function GenerateRandomLastName() As String
        Return RandomLastNames(Core.RND.Next(RandomLastNames.Count - 1))
    End Function
    ''' <summary>
    ''' Takes a custom entry first while any remain, otherwise a pool name. A custom entry is "name"
    ''' or "name,sex". For example, "Alex,F" yields "Alex" and forces isMale to False, and that sex
    ''' is also used for any retry. "Alex,x" or "Alex" keeps the caller's sex.
    ''' </summary>
    Public Shared Function GenerateName(ByVal isMale As Boolean) As String
        Dim g As String
        If CustomNames.Count > 0 Then
            Dim t As Integer = Core.RND.Next(CustomNames.Count - 1)
            Try
                Dim nameAndSex As String() = CustomNames(t).Split(","c)
                If nameAndSex.Length > 1 Then
                    ' The second field is compared after ToLower but without trimming, so "Alex,
                    ' m" leaves the sex unchanged.
                    If nameAndSex(1).ToLower = "m" Then
                        isMale = True
                    ElseIf nameAndSex(1).ToLower = "f" Then
                        isMale = False
                    End If
                End If
                g = nameAndSex(0)
                ' Each custom entry is removed once used, so it is handed out at most once per
                ' load of CustomNames, even before the repeat check below.
                CustomNames.RemoveAt(t)
            Catch
                g = GenerateRandomFirstName(isMale)
            End Try
        Else
            g = GenerateRandomFirstName(isMale)
        End If
        ' A repeat retries with the sex just resolved, while a first name of that sex is unused;
        ' once all have been handed out, the repeat is returned. Each retry adds a stack frame.
        If GeneratedNames.Contains(g) AndAlso Not AllFirstNamesUsed(isMale) Then Return GenerateName(isMale)
        ' Custom names are recorded here too, so a custom name equal to a pool name counts toward
        ' AllFirstNamesUsed for that pool.
        GeneratedNames.Add(g)
        Return g
    End Function

    ''' <summary>True once every first name of the sex has been handed out.</summary>
    Public Shared Function AllFirstNamesUsed(ByVal isMale As Boolean) As Boolean
        ' Checks each pool name with a linear Contains on GeneratedNames, so the cost grows with
        ' pool size times names generated. An empty pool counts as all used, so GenerateName
        ' returns a repeat at once.
        Return If(isMale, RandomFirstNamesM, RandomFirstNamesF).TrueForAll(AddressOf GeneratedNames.Contains)
    End Function

    ''' <summary>
    ''' Tracks which header was seen last. None is the state before any header, and lines read in it
    ''' are dropped.
    ''' </summary>
    Private Enum NameSections
        None
        MaleNames
        FemaleNames
        Surnames
    End Enum


    Public Shared Sub InitialiseNames()
        Dim CustomNames As List(Of String) = Nothing
        Dim failed As Boolean = False
        Try
            ' A new enum value is None, so lines before the first "@" header are ignored.
            Dim nameSec As New NameSections
            ' Reads the names text line by line. If the returned string is Nothing, the
            ' StringReader constructor throws, and the Catch below takes the fallback path.
            Using reader As New IO.StringReader(DataManager.GetString("text/names.txt"))
                Dim line As String = reader.ReadLine()
                ' Only the first line is trimmed. On later lines, surrounding spaces stay part of
                ' a name, and a header with trailing spaces is not recognised, so it gets added as
                ' a name. An empty text makes ReadLine return Nothing here, so Trim throws and the
                ' fallback is used.
                line = line.Trim
                Do While Not line Is Nothing
                    ' Skips comment lines and empty lines. A line of only spaces is not empty
                    ' here, so it is added to the current section.
                    If Not line.StartsWith("//") And line.Length > 0 Then
                        ' Header lines switch sections and are not stored. Any other line goes to
                        ' the section chosen by the most recent header.
                        Select Case line
                            Case "@male_firstnames"
                                nameSec = NameSections.MaleNames
                            Case "@female_firstnames"
                                nameSec = NameSections.FemaleNames
                            Case "@surnames"
                                nameSec = NameSections.Surnames
                            Case Else
                                Select Case nameSec
                                    Case NameSections.MaleNames
                                        RandomFirstNamesM.Add(line)
                                    Case NameSections.FemaleNames
                                        RandomFirstNamesF.Add(line)
                                    Case NameSections.Surnames
                                        RandomLastNames.Add(line)
                                End Select
                        End Select
                    End If
                    line = reader.ReadLine
                Loop
            End Using
        Catch
            ' Any failure during the read shows a blocking message. The Catch then empties all
            ' three pools, so names read before the failure never mix with the fallback lists.
            MsgBox("An error occurred while trying to load names.txt." & ControlChars.NewLine & ControlChars.NewLine & "Custom names will not be used.")
            RandomFirstNamesM.Clear()
            RandomFirstNamesF.Clear()
            RandomLastNames.Clear()
            failed = True
        End Try

        ' The built-in lists are used only when reading threw. A read that succeeds but has no
        ' names under a header leaves that pool empty, and no fallback is added.
        If failed Then
            'Male
            RandomFirstNamesM.Add("Bob")
            RandomFirstNamesM.Add("Michael")
            RandomFirstNamesM.Add("John")
            RandomFirstNamesM.Add("Simon")
            RandomFirstNamesM.Add("Anthony")
            RandomFirstNamesM.Add("James")
            RandomFirstNamesM.Add("Samuel")
            RandomFirstNamesM.Add("Tim")
            RandomFirstNamesM.Add("David")
            RandomFirstNamesM.Add("Allen")
            RandomFirstNamesM.Add("Jake")
            RandomFirstNamesM.Add("Richard")

            'Female
            RandomFirstNamesF.Add("Lisa")
            RandomFirstNamesF.Add("Sarah")
            RandomFirstNamesF.Add("Olivia")
            RandomFirstNamesF.Add("Rachael")
            RandomFirstNamesF.Add("Christine")
            RandomFirstNamesF.Add("Regina")
            RandomFirstNamesF.Add("Hayley")
            RandomFirstNamesF.Add("Kim")
            RandomFirstNamesF.Add("Melanie")

            'Male
            RandomFirstNamesM.Add("Trevor")
            RandomFirstNamesM.Add("Davis")
            RandomFirstNamesM.Add("Gregory")
            RandomFirstNamesM.Add("Julian")
            RandomFirstNamesM.Add("Bob")
            RandomFirstNamesM.Add("Brian")
            RandomFirstNamesM.Add("Fred")
            RandomFirstNamesM.Add("Chris")
            RandomFirstNamesM.Add("Cameron")
            RandomFirstNamesM.Add("Oscar")

            'Female
            RandomFirstNamesF.Add("Amanda")
            RandomFirstNamesF.Add("Anne")
            RandomFirstNamesF.Add("Rebecca")
            RandomFirstNamesF.Add("Wendy")
            RandomFirstNamesF.Add("Tanya")
            RandomFirstNamesF.Add("Belinda")
            RandomFirstNamesF.Add("Nancy")
            RandomFirstNamesF.Add("Patricia")
            RandomFirstNamesF.Add("Sally")
            RandomFirstNamesF.Add("Julia")

            'Male
            RandomFirstNamesM.Add("Oliver")
            RandomFirstNamesM.Add("Brad")
            RandomFirstNamesM.Add("Harris")
            RandomFirstNamesM.Add("Ivan")
            RandomFirstNamesM.Add("Boris")
            RandomFirstNamesM.Add("Graham")
            RandomFirstNamesM.Add("Edward")
            RandomFirstNamesM.Add("Zack")
            RandomFirstNamesM.Add("George")

            'Female
            RandomFirstNamesF.Add("Gloria")
            RandomFirstNamesF.Add("Vanessa")
            RandomFirstNamesF.Add("Danielle")
            RandomFirstNamesF.Add("Fran")
            RandomFirstNamesF.Add("Cindy")
            RandomFirstNamesF.Add("Samantha")
            RandomFirstNamesF.Add("Cassie")
            RandomFirstNamesF.Add("Jane")
            RandomFirstNamesF.Add("Xena")

            'Male
            RandomFirstNamesM.Add("Craig")
            RandomFirstNamesM.Add("Ben")
            RandomFirstNamesM.Add("Jacob")
            RandomFirstNamesM.Add("Nathan")
            RandomFirstNamesM.Add("Nick")
            RandomFirstNamesM.Add("Francis")
            RandomFirstNamesM.Add("Peter")
            RandomFirstNamesM.Add("Paul")
            RandomFirstNamesM.Add("Frank")
            RandomFirstNamesM.Add("Victor")
            RandomFirstNamesM.Add("William")
            RandomFirstNamesM.Add("Brock")
            RandomFirstNamesM.Add("Liam")
            RandomFirstNamesM.Add("Henry")
            RandomFirstNamesM.Add("Matthew")
            RandomFirstNamesM.Add("Logan")
            RandomFirstNamesM.Add("Angus")

            'Female
            RandomFirstNamesF.Add("Peta")
            RandomFirstNamesF.Add("Lana")
            RandomFirstNamesF.Add("Holly")
            RandomFirstNamesF.Add("Nicole")
            RandomFirstNamesF.Add("Stephanie")
            RandomFirstNamesF.Add("Brooke")
            RandomFirstNamesF.Add("Louise")
            RandomFirstNamesF.Add("Linda")
            RandomFirstNamesF.Add("Natalie")
            RandomFirstNamesF.Add("Sharon")
            RandomFirstNamesF.Add("Crystal")
            RandomFirstNamesF.Add("April")
            RandomFirstNamesF.Add("Summer")
            RandomFirstNamesF.Add("Autumn")
            RandomFirstNamesF.Add("Kathleen")
            RandomFirstNamesF.Add("Tamara")
            RandomFirstNamesF.Add("Jessica")
            RandomFirstNamesF.Add("Jade")
            RandomFirstNamesF.Add("Yvonne")
            RandomFirstNamesF.Add("Irene")

            'Last names

            RandomLastNames.Add("Wilson")
            RandomLastNames.Add("Cross")
            RandomLastNames.Add("Smith")
            RandomLastNames.Add("Locke")
            RandomLastNames.Add("Wong")
            RandomLastNames.Add("Poe")
            RandomLastNames.Add("Lovecraft")
            RandomLastNames.Add("Hemmingway")
            RandomLastNames.Add("Freud")
            RandomLastNames.Add("Hubbard")
            RandomLastNames.Add("Coontz")
            RandomLastNames.Add("Howard")
            RandomLastNames.Add("Weinstein")
            RandomLastNames.Add("Spielberg")
            RandomLastNames.Add("Lucas")
            RandomLastNames.Add("Craven")
            RandomLastNames.Add("Grimm")
            RandomLastNames.Add("Cohen")
            RandomLastNames.Add("Wright")
            RandomLastNames.Add("Lewis")
            RandomLastNames.Add("Tolkien")
            RandomLastNames.Add("Romero")
            RandomLastNames.Add("Carroll")
            RandomLastNames.Add("Shakespeare")
            RandomLastNames.Add("Bay")
            RandomLastNames.Add("Fincher")
            RandomLastNames.Add("Ritchie")
            RandomLastNames.Add("Fitzgerald")
            RandomLastNames.Add("Carey")
            RandomLastNames.Add("Lee")
            RandomLastNames.Add("Jackson")
            RandomLastNames.Add("Ford")
            RandomLastNames.Add("Schwartz")
            RandomLastNames.Add("Robinson")
            RandomLastNames.Add("Jones")
            RandomLastNames.Add("Murphy")
            RandomLastNames.Add("Walker")
            RandomLastNames.Add("Avery")
            RandomLastNames.Add("Law")
            RandomLastNames.Add("Newton")
            RandomLastNames.Add("Gibson")
            RandomLastNames.Add("McCain")
            RandomLastNames.Add("Federer")
            RandomLastNames.Add("Woods")
            RandomLastNames.Add("Taylor")
            RandomLastNames.Add("Overton")
            RandomLastNames.Add("Hewitt")
            RandomLastNames.Add("Booker")
            RandomLastNames.Add("MacGyver")
        End If
    End Sub

End Class
