' Exercises PPTReport's section readers, token and substring helpers and shape finders on small
' inputs. Reader builds an LF-separated UTF-8 stream. One stream is passed to successive calls to
' check which line each read stops after. The finder test opens a one-slide XML presentation with
' a window and reads Window.Selection after each finder.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports PowerPointReport
Imports Xunit

Public Class ReadingTests

    Private Const EndMark As String = "@@@@@@@@@@@@"
    Private ReadOnly Report As New PPTReport()
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets fresh Report and Tags.
    ''' </summary>
    Private ReadOnly Tags As New StringCollection From {"[Note]", "[EOF]"}

    ''' <summary>
    ''' No separator follows the last line, so Reader("a", "b") reads "a", then "b", then Nothing.
    ''' </summary>
    Private Shared Function Reader(ParamArray Lines As String()) As StreamReader
        Return New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(String.Join(vbLf, Lines))))
    End Function

    <Fact>
    Public Sub ReadGeneralBlockStopsAtATagAndDropsTrailingEmptyLines()
        Dim Block As String = Nothing
        Dim File As StreamReader = Reader("one", "two", "", "", "[Note]", "[EOF]", "rest")
        Report.ReadGeneralBlock(File, Block, Tags)
        ' Lines are joined with CR, and the two empty lines before [Note] are dropped.
        Assert.Equal("one" & vbCr & "two", Block)
        Report.ReadGeneralBlock(File, Block, Tags)
        ' The first read consumed [Note]. The second meets [EOF] at once, so it gives an empty
        ' block and consumes [EOF], which leaves "rest" as the next line.
        Assert.Equal("", Block)
        Assert.Equal("rest", File.ReadLine())
        ' A file that ends without its tag ends the block at the last line.
        Report.ReadGeneralBlock(Reader("last", "line"), Block, Tags)
        Assert.Equal("last" & vbCr & "line", Block)
    End Sub

    <Fact>
    Public Sub ReadPictureBlockKeepsFlaggedEntriesWithTheBarePath()
        Dim Files As New StringCollection, Descriptions As New StringCollection
        ' There are two entries, each ended by EndMark. A leading 0 drops the Skip entry along
        ' with its description. With True the path follows two numbers and may hold spaces; with
        ' False it follows five.
        Dim File As StreamReader = Reader("2", "0 0 a_PT_P_1_Skip.png", "skipped", EndMark,
                                          "1 7 dir/a_PT_P_2_Temp map.png", "first", "second", EndMark, "[Figures_MV]")
        Report.ReadPictureBlock(File, Files, Tags, Descriptions, True)
        Assert.Equal({"dir/a_PT_P_2_Temp map.png"}, Files.Cast(Of String)())
        Assert.Equal({"first" & vbCr & "second"}, Descriptions.Cast(Of String)())
        Assert.Equal("[Figures_MV]", File.ReadLine())

        Files.Clear()
        Descriptions.Clear()
        Report.ReadPictureBlock(Reader("1", "1 0 0 0 0 b_FLOW_Fill.png", EndMark), Files, Tags, Descriptions, False)
        Assert.Equal({"b_FLOW_Fill.png"}, Files.Cast(Of String)())
        ' An entry without description lines still adds an empty string, which keeps Descriptions
        ' aligned with Files.
        Assert.Equal({""}, Descriptions.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub ReadPictureBlockUserSplitsAtTheLastBarAndDropsMissingFiles()
        Dim Files As New StringCollection, Descriptions As New StringCollection, Titles As New StringCollection
        Dim Picture As String = Path.GetTempFileName()
        Report.ReadPictureBlock_User(Reader("2", "1 Lost | " & Picture & ".missing", "lost", EndMark,
                                            "1 Gate | side | " & Picture, "gate", EndMark),
                                     Files, Tags, Descriptions, Titles)
        ' The title runs from after the flag to the last bar, trimmed. GetTempFileName created
        ' only Picture, so the .missing path names no file and that entry adds nothing to any
        ' list.
        Assert.Equal({"Gate | side"}, Titles.Cast(Of String)())
        Assert.Equal({Picture}, Files.Cast(Of String)())
        Assert.Equal({"gate"}, Descriptions.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub GetTokenAndTrimToNextSplitAtWhitespace()
        Dim Rest As String = Nothing
        ' Tabs count as whitespace, and inner spaces of the rest are kept.
        Report.TrimToNext(" 1" & vbTab & " 0 C:\a b.png", Rest)
        Assert.Equal("0 C:\a b.png", Rest)
        Report.TrimToNext("single", Rest)
        Assert.Equal("", Rest)

        Dim Token As String = Nothing
        Report.GetToken("1 0 x.png", Token, 0)
        Assert.Equal("1", Token)
        ' The third argument is a character position. Position 3 is the space before "x.png", so
        ' that token is read; "1 0" has length 3, so from 3 nothing is left.
        Report.GetToken("1 0 x.png", Token, 3)
        Assert.Equal("x.png", Token)
        Report.GetToken("1 0", Token, 3)
        Assert.Equal("", Token)
    End Sub

    <Fact>
    Public Sub FigureTitlesComeFromTheFileName()
        ' Traced: LastRightof cuts after the last "_PT_R_", skipping the directory's, giving
        ' "3_Temp.jpg". Rightof cuts after the first "_", giving "Temp.jpg", and LastLeftof cuts
        ' before the last dot.
        Assert.Equal("Temp", Report.LastLeftof(Report.Rightof(Report.LastRightof("C:\x_PT_R_a\b_PT_R_3_Temp.jpg", "_PT_R_"), "_"), "."))
        ' LastRightof gives "Fill.time.png", and only the last dot is cut.
        Assert.Equal("Fill.time", Report.LastLeftof(Report.LastRightof("a_FLOW_b_FLOW_Fill.time.png", "_FLOW_"), "."))
        Assert.Equal("warp", Report.LastLeftof(Report.LastRightof("C:\res.d\warp.gif", "\"), "."))
        ' With no backslash, LastRightof returns the whole string.
        Assert.Equal("warp", Report.LastLeftof(Report.LastRightof("warp.avi", "\"), "."))
    End Sub

    <Fact>
    Public Sub FindersLeaveTheTaggedShapeSelected()
        Dim Template As String = Path.GetTempFileName()
        Call <presentation><slide>
                 <shape alt="IMAGE1">caption</shape><shape>other</shape><shape>x TAG y</shape><shape>TAG after</shape>
             </slide></presentation>.Save(Template)
        Dim App As New ApplicationClass
        App.Presentations.Open(Template, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Dim Window As DocumentWindow = App.ActiveWindow
        Window.View.GotoSlide(1)

        Report.FindTextShape(Window, "TAG")
        ' Shape 3 is chosen over shape 4, which also contains TAG, and the whole shape is selected
        ' rather than only TAG.
        Assert.Equal("x TAG y", Window.Selection.TextRange.Text)
        Report.FindImageShape(Window, "IMAGE1")
        Assert.Equal("caption", Window.Selection.TextRange.Text)
        Report.FindTextShape_2(Window, "TAG")
        Assert.Equal("x TAG y", Window.Selection.TextRange.Text)
    End Sub

End Class
