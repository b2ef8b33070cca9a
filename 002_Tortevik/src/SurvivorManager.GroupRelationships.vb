Partial Public Class SurvivorManager

    Partial Public Class SurvivorCollection

        ''' <summary>
        ''' The names of one or two survivors ("Ann", "Ann and Bob"), otherwise "We". The Lower and
        ''' They forms below follow the same rule.
        ''' </summary>
        Public Function NameOrCoupleOrWe() As String
            Return If(_internalList.Count > 2, "We", ToString())
        End Function
        Public Function NameOrCoupleOrWeLower() As String
            Return If(_internalList.Count > 2, "we", ToString())
        End Function
        Public Function NameOrCoupleOrThey() As String
            Return If(_internalList.Count > 2, "They", ToString())
        End Function
        Public Function NameOrCoupleOrTheyLower() As String
            Return If(_internalList.Count > 2, "they", ToString())
        End Function

        ''' <summary>
        ''' The name of a single survivor, otherwise "We".
        ''' </summary>
        Public Function NameOrWe() As String
            Return If(_internalList.Count = 1, ToString(), "We")
        End Function

        ''' <summary>
        ''' "He" or "She" for a single survivor, otherwise "We".
        ''' </summary>
        Public Function HeSheWe() As String
            Return If(_internalList.Count = 1, HeSheThey(), "We")
        End Function

        ''' <summary>
        ''' A random survivor, of that occupation when one is given; Nothing when there is none.
        ''' </summary>
        Public Function GetRandom(Optional ByVal occupationName As String = Nothing) As Survivor
            If occupationName Is Nothing Then Return GetRandomSurvivor()
            Return GetSurvivorsOfOccupation(occupationName).GetRandomSurvivor()
        End Function

        Public Function GetSurvivorsOfOccupation(ByVal occupationNames As List(Of String)) As SurvivorCollection
            Return New SurvivorCollection(_internalList.Where(Function(s) occupationNames.Contains(s.Occupation.Name)))
        End Function

        ''' <summary>
        ''' The survivors ordered by their average relationship with the rest of the collection,
        ''' most popular first, or least popular first when mostPopularFirst is False.
        ''' </summary>
        Public Function GetSurvivorsRankedByPopularity(Optional ByVal mostPopularFirst As Boolean = True) As SurvivorCollection
            Dim ranked = _internalList.OrderByDescending(Function(s) s.GetAverageRelationshipWithGroup(Me)).ToList
            If Not mostPopularFirst Then ranked.Reverse()
            Return New SurvivorCollection(ranked)
        End Function

        ''' <summary>
        ''' The two survivors here who get along worst, when their score is below maxScore;
        ''' otherwise Nothing. With random, any pair below maxScore may be chosen.
        ''' </summary>
        Public Function GetEnemyPair(ByVal random As Boolean, ByVal maxScore As Single) As SurvivorCollection
            Dim enemies As New List(Of Relationship)
            For Each r In Relationships
                If _internalList.Contains(r.FirstSurvivor) AndAlso _internalList.Contains(r.SecondSurvivor) AndAlso r.Score < maxScore Then enemies.Add(r)
            Next
            If enemies.Count = 0 Then Return Nothing
            enemies = enemies.OrderBy(Function(r) r.Score).ToList
            Dim pair = enemies(If(random, RND.Next(0, enemies.Count - 1), 0))
            Return New SurvivorCollection From {pair.FirstSurvivor, pair.SecondSurvivor}
        End Function

        ''' <summary>
        ''' Splits the survivors other than the dead one into mourners and those prejudiced against
        ''' the dead survivor, as a death in combat does: grief strains the mourners' relationships
        ''' with each other by 3 and the others' by 0.5. Returns the mourners, then the others.
        ''' </summary>
        Public Function AdjustRelationshipsOnDeathAndGetGroups(ByVal dead As Survivor) As List(Of SurvivorCollection)
            Dim mourners As New SurvivorCollection
            Dim prejudiced As New SurvivorCollection
            For Each s In _internalList
                If s Is dead Then Continue For
                If PrejudicesExists(s, dead) Then prejudiced.Add(s) Else mourners.Add(s)
            Next
            mourners.ApplyNegativeExperience(3)
            prejudiced.ApplyNegativeExperience(0.5F)
            Return New List(Of SurvivorCollection) From {mourners, prejudiced}
        End Function

        ''' <summary>
        ''' Runs AdjustRelationshipsOnDeathAndGetGroups and tells how the groups took the loss.
        ''' </summary>
        Public Function AdjustRelationshipsOnDeathWithString(ByVal dead As Survivor) As String
            Dim groups = AdjustRelationshipsOnDeathAndGetGroups(dead)
            Dim text As String = ""
            If groups(0).Count > 0 Then text &= groups(0).ToString & " " & groups(0).IsAre.ToLower & " distraught. "
            If groups(1).Count > 0 Then text &= groups(1).ToString & " " & groups(1).IsAre.ToLower & " unmoved by the loss. "
            Return text
        End Function

        ''' <summary>
        ''' Who was sorry and who was glad to see the survivor go, by prejudice towards them.
        ''' </summary>
        Public Function GetRelationshipStringOnSurvivorLeaving(ByVal leaving As Survivor) As String
            Dim glad As New SurvivorCollection(_internalList.Where(Function(s) s IsNot leaving AndAlso PrejudicesExists(s, leaving)))
            Dim sorry As New SurvivorCollection(_internalList.Where(Function(s) s IsNot leaving AndAlso Not glad.Contains(s)))
            Dim text As String = ""
            If sorry.Count > 0 Then text &= sorry.ToString & " " & sorry.WasWere.ToLower & " sorry to see " & leaving.Name & " go. "
            If glad.Count > 0 Then text &= glad.ToString & " " & glad.WasWere.ToLower & " glad to see " & leaving.HimHer.ToLower & " go. "
            Return text
        End Function

        ''' <summary>
        ''' Names those in the group who are prejudiced against the survivor who just joined.
        ''' </summary>
        Public Function GetNewSurvivorAdjustmentString(ByVal newSurvivor As Survivor) As String
            Dim wary As New SurvivorCollection(_internalList.Where(Function(s) s IsNot newSurvivor AndAlso PrejudicesExists(s, newSurvivor)))
            If wary.Count = 0 Then Return ""
            Return wary.ToString & " " & If(wary.Count = 1, "doesn't", "don't") & " trust " & newSurvivor.HimHer.ToLower & ". "
        End Function

        ''' <summary>
        ''' Names those in the group who would have welcomed the survivor who was turned away.
        ''' </summary>
        Public Function GetNewSurvivorDeniedString(ByVal newSurvivor As Survivor) As String
            Dim welcoming As New SurvivorCollection(_internalList.Where(Function(s) s IsNot newSurvivor AndAlso Not PrejudicesExists(s, newSurvivor)))
            If welcoming.Count = 0 Then Return ""
            Return welcoming.ToString & " wanted " & newSurvivor.HimHer.ToLower & " to stay. "
        End Function

    End Class

    Partial Public Class Survivor

        ''' <summary>
        ''' The average relationship score between this survivor and the others in the group; 10,
        ''' the same as SurvivorCollection.GetAverageRelationshipScore gives one survivor, when
        ''' there are no others.
        ''' </summary>
        Public Function GetAverageRelationshipWithGroup(ByVal group As SurvivorCollection) As Single
            Dim others = group.Where(Function(s) s IsNot Me).ToList
            If others.Count = 0 Then Return 10
            Return others.Average(Function(s) SurvivorManager.Relationships(Me, s).Score)
        End Function

        ''' <summary>
        ''' A negative experience between this survivor and each other survivor in the group.
        ''' </summary>
        Public Sub ApplyNegativeExperienceTowardGroup(ByVal group As SurvivorCollection, Optional ByVal magnitude As Single = 1.0F)
            For Each s In group
                If s Is Me Then Continue For
                Dim pair As New SurvivorCollection From {Me, s}
                pair.ApplyNegativeExperience(magnitude)
            Next
        End Sub

    End Class

End Class
