Imports Tortevik.DataManager

Partial Public Class GameManager

    ''' <summary>
    ''' Every public shared property here is written to options.cfg as one "Name|Value" line,
    ''' found by reflection. Adding a property persists it automatically. Its type must be
    ''' convertible from text by Convert.ChangeType, and its text must not contain "|".
    ''' </summary>
    Public Class GameOptions

        ''' <summary>Whether the Military time format is enabled or not</summary>
        Public Shared Property MilitaryTimeFormat As Boolean = False
        ''' <summary>Whether to disable animations or not</summary>
        Public Shared Property DisableAnimations As Boolean = False
        ''' <summary>Whether to disable background music or not</summary>
        Public Shared Property DisableMusic As Boolean = False
        ''' <summary>Whether to disable sound effects or not</summary>
        Public Shared Property DisableSound As Boolean = False
        ''' <summary>Whether to disable special effects or not</summary>
        Public Shared Property DisableSpecialEffects As Boolean = False
        ''' <summary>Whether to enable the alternate rendering mode or not.</summary>
        Public Shared Property AlternateRenderingMode As Boolean = False
        ''' <summary>Whether to use GDI+ images in the alternate rendering mode if possible</summary>
        Public Shared Property DrawableUsesGDIPlusImage As Boolean = False
        ''' <summary>Whether the game plays in windowed mode or not</summary>
        Public Shared Property WindowedMode As Boolean = True
        ''' <summary>Whether to disable game update checks</summary>
        Public Shared Property DisableUpdate As Boolean = False
        ''' <summary>Whether to enable fast asset loading</summary>
        Public Shared Property EnableFastAssetLoading As Boolean = False
        ''' <summary>Whether the greenlight HUD button is disabled</summary>
        Public Shared Property HideGreenlightButton As Boolean = False
        ''' <summary>Whether the movement hint has been shown or not</summary>
        Public Shared Property ShownMovementHint As Boolean = False
        ''' <summary>Whether social media integration is enabled or not</summary>
        Public Shared Property EnableSocialMediaIntegration As Boolean = False
        ''' <summary>Whether to enable direct2D processing mode</summary>
        Public Shared Property EnableDirect2D As Boolean = False
        ''' <summary>Whether the survivor right click hint has been shown</summary>
        Public Shared Property ShownSurvivorRightClickTutorial As Boolean = False
        ''' <summary>Whether the rescue item tutorial hint has been shown</summary>
        Public Shared Property ShownRescueItemHint As Boolean = False
        ''' <summary>Whether metrics are enabled</summary>
        Public Shared Property EnableMetrics As Boolean = True

        Public Shared Property SkipResolutionCheck As Boolean = False

        Public Shared Property EnableScaling As Boolean = False

        Public Shared Property ShownInjuryHint As Boolean = False

        Public Shared Property RegenerateTexturesDuringLoad As Boolean = False

        Public Shared Property ShownSuppliesTutorial As Boolean = False

        ''' <summary>
        ''' Load keeps only the text between the first and second "|", so values containing "|"
        ''' come back cut short.
        ''' </summary>
        Public Shared Property LastShownBackgrounds As String = ""

        Public Shared Property ShownBookmarkTutorial As Boolean

        Public Shared Property ShownRumourTutorial As Boolean

        Public Shared Property DXT5AssetCreation As Boolean = False

        ''' <summary>
        ''' The text options below default to "default", and Load overwrites them with whatever
        ''' text the file holds.
        ''' </summary>
        Public Shared Property ZombieFlowRate As String = "default"

        Public Shared Property ZombiesInLocation As String = "default"

        Public Shared Property AmmoDistribution As String = "default"

        Public Shared Property FoodDistribution As String = "default"

        Public Shared Property MedicineDistribution As String = "default"

        Public Shared Property SurvivorsFight As String = "default"

        ''' <summary>
        ''' Rewrites the whole file from the current values. Properties are listed by
        ''' GetProperties, whose order only affects line order, since Load matches by name.
        ''' </summary>
        Public Shared Sub Save()

            Dim filePath As String = DataManager.GameUserDataPath & "\options.cfg"
            Dim stringsToWrite As New List(Of String)

            ' The old file is deleted before writing. If the write then fails, no options file
            ' exists and the next Load keeps the defaults.
            If IO.File.Exists(filePath) Then IO.File.Delete(filePath)

            'Loop through properties in class
            Dim t As Type = GetType(GameManager.GameOptions)
            For Each pInfo As Reflection.PropertyInfo In t.GetProperties()

                ' Shared properties ignore the target argument. A property holding Nothing
                ' makes ToString throw, so text options must never be set to Nothing.
                Dim pVal As Object = pInfo.GetValue(t, Nothing)
                stringsToWrite.Add(pInfo.Name & "|" & pVal.ToString)
            Next

            'Finally write all lines
            IO.File.WriteAllLines(filePath, stringsToWrite.ToArray)

        End Sub

        ''' <summary>
        ''' A missing file leaves every default in place. Blank lines, lines without "|" and
        ''' unknown names are skipped, so old files with removed options still load. A value
        ''' that cannot be converted throws and stops the rest of the file.
        ''' </summary>
        Public Shared Sub Load()

            Dim filePath As String = DataManager.GameUserDataPath & "\options.cfg"

            If IO.File.Exists(filePath) Then

                Dim t As Type = GetType(GameManager.GameOptions)

                For Each line As String In IO.File.ReadAllLines(filePath)

                    If line.Trim.Length > 0 AndAlso line.Contains("|") Then

                        Dim pName As String = line.Split("|")(0)
                        ' Only the second field is read; anything after a further "|" is
                        ' dropped.
                        Dim pValue As String = line.Split("|")(1)

                        Dim pInfo As Reflection.PropertyInfo = t.GetProperty(pName)
                        If pInfo IsNot Nothing Then
                            ' Booleans are read back from the "True"/"False" text that Save
                            ' writes.
                            pInfo.SetValue(t, Convert.ChangeType(pValue, pInfo.PropertyType), Nothing)
                        End If
                    End If

                Next
            End If
        End Sub

    End Class
End Class
