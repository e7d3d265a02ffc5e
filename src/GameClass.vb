''' <summary>
''' The running game: the scenario (Data), the user interface state (EditObj), the helper objects
''' that work on them, the screen and view fields, and the program's own look: fonts, colours, the
''' sprite ids of its graphics (BitmapStore ids of files in the graphics folder beside the
''' program) and the table of buttons the welcome window shows.
''' Form1 creates it once, behind the licence check; loading a scenario replaces Data and EditObj.
''' </summary>
Public Class GameClass
    ' The program folder, ending in a separator. Graphics, sounds, scenarios, saved games and
    ' editobj.txt are found from here.
    Public AppPath As String
    ''' <summary>
    ''' Set once in New from tformref and not reassigned by the code here.
    ''' </summary>
    Public FormRef As Form1
    ''' <summary>
    ''' New gives it a DataClass(25, 25) before any scenario exists, so screens such as
    ''' FirstScreenClass can read game.Data.Round at start-up; loading a scenario replaces the
    ''' object, so code should read game.Data each time rather than keep its own reference.
    ''' </summary>
    Public Data As DataClass
    ''' <summary>
    ''' Built in New from editobj.txt in AppPath; because loading a scenario replaces it, flags set
    ''' on the old object are lost, which is why FirstScreenClass.HandleMouseClick sets ShownWelcome
    ''' on the current one after a screen change.
    ''' </summary>
    Public EditObj As EditClass

    ' The helper objects. AIObj and NewAIObj are the same NewAIClass object.
    Public HandyFunctionsObj As HandyFunctionsclass
    ''' <summary>
    ''' GameLoopScreenClass drives the turn cycle through this object: NextTurn, EndTurn, then
    ''' StartAITurn for an AI regime.
    ''' </summary>
    Public ProcessingObj As ProcessingClass
    Public EventRelatedObj As EventRelatedClass
    Public CustomBitmapObj As CustomBitmapClass
    Public NewAIObj As NewAIClass
    ''' <summary>
    ''' New sets this to the NewAIObj instance; assigning a new object to one of the two fields
    ''' later does not change the other.
    ''' </summary>
    Public AIObj As NewAIClass
    ''' <summary>
    ''' The thread an AI turn runs on; GameLoopScreenClass.HandleTimer joins it only after its
    ''' ThreadState reads Stopped, so the Join does not block the timer tick.
    ''' </summary>
    Public AIThread As System.Threading.Thread
    ''' <summary>
    ''' HandleTimer clears this together with AIThreadRunning after the join and before
    ''' NewAIObj.CloseAI.
    ''' </summary>
    Public AIRunning As Boolean
    ''' <summary>
    ''' HandleTimer looks at AIThread only while this is True, so it must be set whenever AIThread
    ''' is started and holds a live thread.
    ''' </summary>
    Public AIThreadRunning As Boolean
    Public TempCombat As CombatClass
    Public EditorBlock As Boolean

    ' The drawing area of the main window, the selected hex (-1 when none) and the top left hex
    ' of the map view.
    Public ScreenWidth As Integer
    ''' <summary>
    ''' New sets 1024 by 768, and screens centre their 1024 by 768 windows at Int((ScreenWidth -
    ''' 1024) / 2): 0 at this size, 128 for a width of 1280, and a negative offset on a smaller
    ''' area.
    ''' </summary>
    Public ScreenHeight As Integer
    ''' <summary>
    ''' -1 stands for no selection: Form3.ShowHex shows "No hex selected." when either value is
    ''' below 0, and UnitMovePrediction returns an empty list when x or y is -1.
    ''' </summary>
    Public SelectX As Integer
    Public SelectY As Integer
    Public CornerX As Integer
    Public CornerY As Integer

    ' Fonts, sized in pixels.
    Public BradatroFont1 As Font
    Public BradatroFont2 As Font
    Public BradatroFont3 As Font
    Public BradatroFont4 As Font
    Public BradatroFont5 As Font
    Public BradatroFont6 As Font
    Public BradatroFont7 As Font
    Public BradatroFont8 As Font
    Public BradatroFont8b As Font
    Public BradatroFont8c As Font
    Public BradatroFont9 As Font
    Public BradatroFont10 As Font
    Public BradatroFont11 As Font
    Public BradatroFont12 As Font
    Public BradatroFont13 As Font
    Public BradatroFont15 As Font
    Public BradatroFont16 As Font
    Public PridaniaFont1 As Font
    Public PridaniaFont2 As Font
    Public PridaniaFont3 As Font
    Public PridaniaFont6 As Font
    Public VicFont1 As Font
    Public VicFont2 As Font
    Public VicFont3 As Font
    Public VicFont4 As Font
    Public VicFont5 As Font

    ' Colours; a Shade colour goes with the colour of the same name as its shadow.
    Public BradatroCol1 As Color
    ''' <summary>
    ''' The first FromArgb value is alpha, so BradatroCol1 and BradatroCol2 (alpha 200) let what is
    ''' drawn beneath show through; the other colours except PridaniaColor2Shade are opaque at 255.
    ''' </summary>
    Public BradatroCol2 As Color
    Public BradatroCol3 As Color
    Public BradatroCol4 As Color
    Public PridaniaColor2 As Color
    ''' <summary>
    ''' White at alpha 128, half transparent, unlike the opaque black-brown it shades.
    ''' </summary>
    Public PridaniaColor2Shade As Color
    Public VicColor1 As Color
    Public VicColor1Shade As Color
    Public VicColor2 As Color
    Public VicColor2Shade As Color
    Public VicColor3 As Color
    Public VicColor4 As Color
    Public VicColor5 As Color
    Public viccolor7 As Color
    Public VicColor8 As Color

    ' Sprite ids of the program's own graphics.
    Public BACKGROUND1 As Integer
    Public BACKGROUND1BRADATRO As Integer
    Public BACKGROUND2 As Integer
    Public BACKGROUND3BRADATRO As Integer
    Public MARCBOTBAR As Integer
    Public MARCINTRO2 As Integer
    Public LOGOFLATTINY As Integer
    Public MGSPLASH As Integer
    Public VRSPLASH As Integer
    Public COMBATART1 As Integer
    Public COMBATART2 As Integer
    Public BUTTONSTEVE1 As Integer
    Public BUTTONSTEVE1b As Integer
    Public BUTTONSTEVE2 As Integer
    Public BUTTONSTEVE2b As Integer
    Public BUTTONMARC1 As Integer
    Public BUTTONMARC1b As Integer
    Public MARCBACK1 As Integer
    Public MARCBACK1b As Integer
    Public MARCBACK2 As Integer
    Public MARCBACK2b As Integer
    Public MARCBACK3 As Integer
    Public MARCBACK3b As Integer
    Public MARCBACK4 As Integer
    Public MARCBACK4b As Integer
    Public Backbutton As Integer
    Public MARCARROW As Integer
    Public OKBALL As Integer
    Public BUTTONLEFT As Integer
    Public BUTTONRIGHT As Integer
    Public BUTTONLEFT2 As Integer
    Public BUTTONRIGHT2 As Integer
    Public VSLIDER As Integer
    Public LISTBACK As Integer
    Public LISTBLOCK As Integer
    Public LISTUP As Integer
    Public LISTDOWN As Integer
    Public SLIDER1 As Integer
    Public MARCLARGETAB As Integer
    Public ICONAP1 As Integer
    Public ICONSU1 As Integer
    Public ICONIN1 As Integer
    Public ICONRD1 As Integer
    Public ICONEX1 As Integer
    Public ICONMO1 As Integer
    Public ICONEN1 As Integer
    Public ICONRD2 As Integer
    Public ICONMO2 As Integer
    Public ICONEX2 As Integer
    Public ICONEN2 As Integer
    Public DEFAULTCOUNTERSMALL As Integer
    Public DEFAULTCOUNTER As Integer
    Public DEFAULTCOUNTERBIG As Integer
    Public SUPPLIESSYMBOL As Integer
    Public MINICARD As Integer
    Public MINICARDBIG As Integer
    Public ACTIONFRAME As Integer
    Public MARCCARD1A As Integer
    Public MARCCARD1B As Integer
    Public MARCCARD1C As Integer
    Public MARCCARD2A As Integer
    Public MARCCARD2B As Integer
    Public MARCCARD2C As Integer
    Public MARCCARD3A As Integer
    Public MARCCARD3B As Integer
    Public MARCCARD3C As Integer
    Public MARCCARD4A As Integer
    Public MARCCARD4B As Integer
    Public MARCCARD4C As Integer
    Public MARCCARD5A As Integer
    Public MARCCARD5B As Integer
    Public MARCCARD5C As Integer
    ''' <summary>
    ''' Indexes 0 to 19, filled in New from nato0.png to nato19.png in the nato subfolder.
    ''' </summary>
    Public NATO() As Integer
    ' The action card backgrounds, one for each colour scheme (300 by 450).
    Public CARD1 As Bitmap
    Public CARD2 As Bitmap
    Public CARD3 As Bitmap
    Public CARD4 As Bitmap
    Public CARD5 As Bitmap

    ' The welcome window's buttons, 1 to ModCounter (slot 0 is not used). ModButType says what a
    ' button does (1 load the scenario ModButDatastring, 2 load that tutorial, 3 pick a scenario
    ' in the folder ModButDatastring, 4 pick a saved game, 5 quit, 6 open the address
    ' ModButDatastring, 14 show the credits). ModButX is the offset from the window's middle,
    ' ModButY from its top, ModButSize the style (1 to 8, 18 a text link) and ModButActive 0
    ' greys a button out.
    Public ModCounter As Integer
    Public ModButType() As Integer
    Public ModButDatastring() As String
    Public ModButText() As String
    Public ModButX() As Integer
    Public ModButY() As Integer
    Public ModButSize() As Integer
    Public ModButActive() As Integer
    ' 0 opens with FirstScreenClass, 1 with FirstScreenClass2.
    Public ModIntroType As Integer
    ' The music of the opening screen, a file in the sound folder.
    Public ModOpeningSoundtrack As String
    ' The scenario folder in the program folder, without a separator at the end.
    Public ModScenarioDir As String

    ''' <summary>
    ''' Order matters: paths, screen size, fonts, colours, sprite ids and the menu table are set
    ''' first, and Data, EditObj and the helpers come last, so each helper is handed a GameClass
    ''' whose fields are already filled.
    ''' </summary>
    Public Sub New(ByVal tformref As Form1)
        Dim i As Integer

        ' The folder of the program file itself, which is the application base when the program
        ' runs (and stays right when a test runner hosts the program's classes).
        AppPath = System.IO.Path.GetDirectoryName(GetType(GameClass).Assembly.Location) & System.IO.Path.DirectorySeparatorChar
        FormRef = tformref
        ' The base size that the 1024 by 768 windows are centred in.
        ScreenWidth = 1024
        ScreenHeight = 768
        ' No hex is selected until the player picks one.
        SelectX = -1
        SelectY = -1

        ' Any installed family does; Mono maps these Windows names to fonts it has.
        BradatroFont1 = New Font("Arial", 24, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont2 = New Font("Arial", 20, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont3 = New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont4 = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont5 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont6 = New Font("Arial", 18, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont7 = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont8 = New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont8b = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont8c = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont9 = New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont10 = New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont11 = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont12 = New Font("Arial", 22, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont13 = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont15 = New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont16 = New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont1 = New Font("Times New Roman", 22, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont2 = New Font("Times New Roman", 18, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont3 = New Font("Times New Roman", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont6 = New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        VicFont1 = New Font("Times New Roman", 22, FontStyle.Bold, GraphicsUnit.Pixel)
        VicFont2 = New Font("Times New Roman", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        VicFont3 = New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel)
        VicFont4 = New Font("Times New Roman", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        VicFont5 = New Font("Times New Roman", 11, FontStyle.Regular, GraphicsUnit.Pixel)

        ' Each colour is given as alpha, red, green, blue.
        BradatroCol1 = Color.FromArgb(200, 40, 46, 56)
        BradatroCol2 = Color.FromArgb(200, 12, 14, 18)
        BradatroCol3 = Color.FromArgb(255, 196, 160, 72)
        BradatroCol4 = Color.FromArgb(255, 150, 150, 140)
        PridaniaColor2 = Color.FromArgb(255, 40, 30, 20)
        PridaniaColor2Shade = Color.FromArgb(128, 255, 255, 255)
        VicColor1 = Color.FromArgb(255, 240, 220, 160)
        VicColor1Shade = Color.FromArgb(255, 40, 30, 10)
        VicColor2 = Color.FromArgb(255, 255, 255, 255)
        VicColor2Shade = Color.FromArgb(255, 0, 0, 0)
        VicColor3 = Color.FromArgb(255, 160, 140, 100)
        VicColor4 = Color.FromArgb(255, 100, 90, 70)
        VicColor5 = Color.FromArgb(255, 200, 60, 40)
        viccolor7 = Color.FromArgb(255, 110, 130, 160)
        VicColor8 = Color.FromArgb(255, 30, 30, 30)

        ' The program's graphics, blank placeholders of the size they are drawn at.
        BACKGROUND1 = BitmapStore.AddFile("systemgraphics/background1.png", True, False)
        BACKGROUND1BRADATRO = BitmapStore.AddFile("systemgraphics/background1bradatro.png", True, False)
        BACKGROUND2 = BitmapStore.AddFile("systemgraphics/background2.png", True, False)
        BACKGROUND3BRADATRO = BitmapStore.AddFile("systemgraphics/background3bradatro.png", True, False)
        MARCBOTBAR = BitmapStore.AddFile("systemgraphics/marcbotbar.png", True, False)
        MARCINTRO2 = BitmapStore.AddFile("systemgraphics/marcintro2.png", True, False)
        LOGOFLATTINY = BitmapStore.AddFile("systemgraphics/logoflattiny.png", True, False)
        MGSPLASH = BitmapStore.AddFile("systemgraphics/mgsplash.png", True, False)
        VRSPLASH = BitmapStore.AddFile("systemgraphics/vrsplash.png", True, False)
        COMBATART1 = BitmapStore.AddFile("systemgraphics/combatart1.png", True, False)
        COMBATART2 = BitmapStore.AddFile("systemgraphics/combatart2.png", True, False)
        BUTTONSTEVE1 = BitmapStore.AddFile("systemgraphics/buttonsteve1.png", True, False)
        BUTTONSTEVE1b = BitmapStore.AddFile("systemgraphics/buttonsteve1b.png", True, False)
        BUTTONSTEVE2 = BitmapStore.AddFile("systemgraphics/buttonsteve2.png", True, False)
        BUTTONSTEVE2b = BitmapStore.AddFile("systemgraphics/buttonsteve2b.png", True, False)
        BUTTONMARC1 = BitmapStore.AddFile("systemgraphics/buttonmarc1.png", True, False)
        BUTTONMARC1b = BitmapStore.AddFile("systemgraphics/buttonmarc1b.png", True, False)
        MARCBACK1 = BitmapStore.AddFile("systemgraphics/marcback1.png", True, False)
        MARCBACK1b = BitmapStore.AddFile("systemgraphics/marcback1b.png", True, False)
        MARCBACK2 = BitmapStore.AddFile("systemgraphics/marcback2.png", True, False)
        MARCBACK2b = BitmapStore.AddFile("systemgraphics/marcback2b.png", True, False)
        MARCBACK3 = BitmapStore.AddFile("systemgraphics/marcback3.png", True, False)
        MARCBACK3b = BitmapStore.AddFile("systemgraphics/marcback3b.png", True, False)
        MARCBACK4 = BitmapStore.AddFile("systemgraphics/marcback4.png", True, False)
        MARCBACK4b = BitmapStore.AddFile("systemgraphics/marcback4b.png", True, False)
        Backbutton = BitmapStore.AddFile("systemgraphics/backbutton.png", True, False)
        MARCARROW = BitmapStore.AddFile("systemgraphics/marcarrow.png", True, False)
        OKBALL = BitmapStore.AddFile("systemgraphics/okball.png", True, False)
        BUTTONLEFT = BitmapStore.AddFile("systemgraphics/buttonleft.png", True, False)
        BUTTONRIGHT = BitmapStore.AddFile("systemgraphics/buttonright.png", True, False)
        BUTTONLEFT2 = BitmapStore.AddFile("systemgraphics/buttonleft2.png", True, False)
        BUTTONRIGHT2 = BitmapStore.AddFile("systemgraphics/buttonright2.png", True, False)
        VSLIDER = BitmapStore.AddFile("systemgraphics/vslider.png", True, False)
        LISTBACK = BitmapStore.AddFile("systemgraphics/listback.png", True, False)
        LISTBLOCK = BitmapStore.AddFile("systemgraphics/listblock.png", True, False)
        LISTUP = BitmapStore.AddFile("systemgraphics/listup.png", True, False)
        LISTDOWN = BitmapStore.AddFile("systemgraphics/listdown.png", True, False)
        SLIDER1 = BitmapStore.AddFile("systemgraphics/slider1.png", True, False)
        MARCLARGETAB = BitmapStore.AddFile("systemgraphics/marclargetab.png", True, False)
        ICONAP1 = BitmapStore.AddFile("systemgraphics/iconap1.png", True, False)
        ICONSU1 = BitmapStore.AddFile("systemgraphics/iconsu1.png", True, False)
        ICONIN1 = BitmapStore.AddFile("systemgraphics/iconin1.png", True, False)
        ICONRD1 = BitmapStore.AddFile("systemgraphics/iconrd1.png", True, False)
        ICONEX1 = BitmapStore.AddFile("systemgraphics/iconex1.png", True, False)
        ICONMO1 = BitmapStore.AddFile("systemgraphics/iconmo1.png", True, False)
        ICONEN1 = BitmapStore.AddFile("systemgraphics/iconen1.png", True, False)
        ICONRD2 = BitmapStore.AddFile("systemgraphics/iconrd2.png", True, False)
        ICONMO2 = BitmapStore.AddFile("systemgraphics/iconmo2.png", True, False)
        ICONEX2 = BitmapStore.AddFile("systemgraphics/iconex2.png", True, False)
        ICONEN2 = BitmapStore.AddFile("systemgraphics/iconen2.png", True, False)
        DEFAULTCOUNTERSMALL = BitmapStore.AddFile("systemgraphics/defaultcountersmall.png", True, False)
        DEFAULTCOUNTER = BitmapStore.AddFile("systemgraphics/defaultcounter.png", True, False)
        DEFAULTCOUNTERBIG = BitmapStore.AddFile("systemgraphics/defaultcounterbig.png", True, False)
        SUPPLIESSYMBOL = BitmapStore.AddFile("systemgraphics/suppliessymbol.png", True, False)
        MINICARD = BitmapStore.AddFile("systemgraphics/minicard.png", True, False)
        MINICARDBIG = BitmapStore.AddFile("systemgraphics/minicardbig.png", True, False)
        ACTIONFRAME = BitmapStore.AddFile("systemgraphics/actionframe.png", True, False)
        MARCCARD1A = BitmapStore.AddFile("systemgraphics/marccard1a.png", True, False)
        MARCCARD1B = BitmapStore.AddFile("systemgraphics/marccard1b.png", True, False)
        MARCCARD1C = BitmapStore.AddFile("systemgraphics/marccard1c.png", True, False)
        MARCCARD2A = BitmapStore.AddFile("systemgraphics/marccard2a.png", True, False)
        MARCCARD2B = BitmapStore.AddFile("systemgraphics/marccard2b.png", True, False)
        MARCCARD2C = BitmapStore.AddFile("systemgraphics/marccard2c.png", True, False)
        MARCCARD3A = BitmapStore.AddFile("systemgraphics/marccard3a.png", True, False)
        MARCCARD3B = BitmapStore.AddFile("systemgraphics/marccard3b.png", True, False)
        MARCCARD3C = BitmapStore.AddFile("systemgraphics/marccard3c.png", True, False)
        MARCCARD4A = BitmapStore.AddFile("systemgraphics/marccard4a.png", True, False)
        MARCCARD4B = BitmapStore.AddFile("systemgraphics/marccard4b.png", True, False)
        MARCCARD4C = BitmapStore.AddFile("systemgraphics/marccard4c.png", True, False)
        MARCCARD5A = BitmapStore.AddFile("systemgraphics/marccard5a.png", True, False)
        MARCCARD5B = BitmapStore.AddFile("systemgraphics/marccard5b.png", True, False)
        MARCCARD5C = BitmapStore.AddFile("systemgraphics/marccard5c.png", True, False)
        ' ReDim NATO(19) gives 20 slots, 0 to 19, matching the loop bounds.
        ReDim NATO(19)
        For i = 0 To 19
            ' Str puts a leading space before a non-negative number, so Trim is needed: for i = 3,
            ' Str gives " 3", Trim gives "3", and the path ends in nato3.png.
            NATO(i) = BitmapStore.AddFile("systemgraphics/nato/nato" & Trim(Str(i)) & ".png", True, False)
        Next
        ' The id from AddFile is used only to fetch frame 0 here and is not stored.
        CARD1 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card1.png", True, False), 0)
        CARD2 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card2.png", True, False), 0)
        CARD3 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card3.png", True, False), 0)
        CARD4 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card4.png", True, False), 0)
        CARD5 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card5.png", True, False), 0)

        ' The opening menu in its plainest form.
        ModIntroType = 0
        ModOpeningSoundtrack = "opening.wav"
        ModScenarioDir = "scenarios"
        ' Set before the ReDims because they size from it; a fifth button needs ModCounter 5
        ' before these lines, or SetModButton(5, ...) throws IndexOutOfRangeException.
        ModCounter = 4
        ReDim ModButType(ModCounter)
        ReDim ModButDatastring(ModCounter)
        ReDim ModButText(ModCounter)
        ReDim ModButX(ModCounter)
        ReDim ModButY(ModCounter)
        ReDim ModButSize(ModCounter)
        ReDim ModButActive(ModCounter)
        ' ModScenarioDir carries no separator, so "/" is appended for the folder button; the four
        ' buttons sit 50 pixels apart, at 400, 450, 500 and 550 from the window's top.
        SetModButton(1, 3, "LOAD SCENARIO", ModScenarioDir & "/", 400)
        ' Types 4, 14 and 5 take no datastring, so an empty one is stored.
        SetModButton(2, 4, "LOAD SAVED GAME", "", 450)
        SetModButton(3, 14, "CREDITS", "", 500)
        SetModButton(4, 5, "QUIT", "", 550)

        ' A placeholder scenario until one is loaded.
        Data = New DataClass(25, 25)
        ' Read from the program folder, not the current directory.
        EditObj = New EditClass(AppPath & "editobj.txt")
        ' Every helper is built with this GameClass (Me) and only after Data and EditObj exist.
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        ProcessingObj = New ProcessingClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        CustomBitmapObj = New CustomBitmapClass(Me)
        NewAIObj = New NewAIClass(Me)
        ' Both fields now point at one NewAIClass.
        AIObj = NewAIObj
    End Sub

    ''' <summary>
    ''' Fills menu slot nr with a 300 pixel wide button (style 3) centred in the welcome window.
    ''' </summary>
    Private Sub SetModButton(ByVal nr As Integer, ByVal buttype As Integer, ByVal buttext As String, ByVal datastring As String, ByVal y As Integer)
        ' nr must lie from 0 to ModCounter, or the array assignments throw
        ' IndexOutOfRangeException; an existing slot is overwritten without a check.
        ModButType(nr) = buttype
        ModButText(nr) = buttext
        ModButDatastring(nr) = datastring
        ' An offset of -150 from the middle with a 300 pixel width puts the button from -150 to
        ' +150; in a 1024 wide window, whose middle is at 512, it runs from 362 to 662.
        ModButX(nr) = -150
        ModButY(nr) = y
        ' Every button made here uses style 3; other styles must be set in the arrays directly.
        ModButSize(nr) = 3
        ' 1 keeps the button usable; 0 would grey it out.
        ModButActive(nr) = 1
    End Sub
End Class
