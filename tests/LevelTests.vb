Imports System.IO
Imports System.Xml

''' <summary>The data files and levels: each level loads through the program's own Create_All and builds what its file holds.</summary>
Public Class LevelTests

    ''' <summary>
    ''' Counts the nodes the XPath selects in a file found under the program's startup folder, so
    ''' each expected number comes from the data file itself rather than from a constant here; a
    ''' file with no matching nodes gives 0 and must leave the counter at 0.
    ''' </summary>
    Private Shared Function CountIn(ByVal szFile As String, ByVal szXPath As String) As Integer
        Dim xdFile As New XmlDocument
        xdFile.Load(Path.Combine(Application.StartupPath, szFile))
        Return xdFile.SelectNodes(szXPath).Count
    End Function

    <Fact>
    Public Sub EveryLevel_LoadsWhatItsFileHolds()
        Game.Play(Me, Sub()
                          ' The order matters: 01_start.xml is the only level started directly,
                          ' and every later entry is reached by a level change from the one loaded
                          ' in the pass before it.
                          For Each szLevel As String In {"01_start.xml", "00_prison.xml", "02_vehicle.xml", "03_campgate.xml", "04_boss.xml"}
                              If szLevel = "01_start.xml" Then
                                  Game.Start(szLevel)
                              Else
                                  ' A level change, as a level script makes it: the loop unloads the level and builds the next.
                                  Game.SetField("szCHANGELEVEL", szLevel)
                                  ' Two frames give the game loop the chance to see szCHANGELEVEL
                                  ' and start the change. Pump is then given the condition that
                                  ' the window's VideoTimer is disabled, so that no load still
                                  ' running on that timer is in progress when the counters are
                                  ' read.
                                  Game.Frames(2)
                                  Game.Pump(Function() Not Game.Window.VideoTimer.Enabled)
                              End If
                              Dim szFile As String = Path.Combine("levels", szLevel)
                              ' Each of the five assertions ties one counter to one section of
                              ' leveldata. For example, a file with three mesh elements under
                              ' leveldata/meshes must leave intNumMeshes at 3, and the same holds
                              ' for actors, vehicles, scripts and sprites.
                              Assert.Equal(CountIn(szFile, "//level/leveldata/meshes/mesh"), CInt(Game.Field("intNumMeshes")))
                              Assert.Equal(CountIn(szFile, "//level/leveldata/actors/actor"), CInt(Game.Field("intNumActors")))
                              Assert.Equal(CountIn(szFile, "//level/leveldata/vehicles/vehicle"), CInt(Game.Field("intNumVehicles")))
                              Assert.Equal(CountIn(szFile, "//level/leveldata/scripts/script"), CInt(Game.Field("intNumScripts")))
                              Assert.Equal(CountIn(szFile, "//level/leveldata/sprites/sprite"), CInt(Game.Field("intNumSprites")))
                          Next
                          Game.SetField("szCHANGELEVEL", "00_prison.xml")             ' no load image: the boss level's load audio is dropped
                          Game.Frames(2)
                          Assert.Equal(0, CInt(Game.Member("Sounds", "sCustLoad").lSound))
                      End Sub)
    End Sub

    <Fact>
    Public Sub LevelNumbers_ReadWithAPointOrAComma_InACommaLocale()
        Game.Play(Me, Sub()
                          Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                          ' Under de-DE the comma is the decimal separator, so a culture-bound
                          ' conversion would not read "1.5" as 1.5. CConv must give 1.5F for both
                          ' spellings: one assertion uses each separator.
                          Assert.Equal(1.5F, CSng(Game.CallSub("CConv", "1.5")))
                          Assert.Equal(1.5F, CSng(Game.CallSub("CConv", "1,5")))
                      End Sub)
    End Sub

    <Fact>
    Public Sub StartLevel_TakesThePlayersWeaponsAndSoundsFromTheDataFiles()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' The expected weapon count is read from data\playerweapons.xml. At the
                          ' start the first two weapons are owned, the third is not, and slot 0 is
                          ' in hand.
                          Assert.Equal(CountIn("data\playerweapons.xml", "//weapons/weapon"), CInt(Game.Field("intNumWeapons")))
                          Dim oPlayer As Object = Game.Field("Player")
                          Assert.True(oPlayer.Weapon(0).bHasIt)
                          Assert.True(oPlayer.Weapon(1).bHasIt)
                          Assert.False(oPlayer.Weapon(2).bHasIt)
                          Assert.Equal(0, CInt(oPlayer.iSelWeapon))
                          ' A nonzero lSound on sLoading shows that the loading sound was set up
                          ' by the time Start returned.
                          Assert.NotEqual(0, CInt(Game.Member("Sounds", "sLoading").lSound))
                      End Sub)
    End Sub

End Class
