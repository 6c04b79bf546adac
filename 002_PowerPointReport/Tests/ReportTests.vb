' Runs PPTReport.CreateFile end to end on a generated XML template and data file, then reloads the
' saved output to check slide text and placed pictures and media. The template has one slide per
' SlideTags entry, and each tag is a shape the report finds by text or alternative text. A second
' run rewrites the data so the movie section lists no pictures.
Imports System.IO
Imports PowerPointReport
Imports Xunit

Public Class ReportTests

    ''' <summary>
    ''' Figure slides hold a title, a description and a picture placeholder, so the first shape the
    ''' report adds to one becomes shape 4.
    ''' </summary>
    Private Const Figure As String = "EVMETO_FIGURES_TITLE|EVMETO_FIGURES_DES|IMAGE1"

    ''' <summary>
    ''' The tags of each template slide, in slide order, as the PPTReport constants name them.
    ''' </summary>
    Private Shared ReadOnly SlideTags As String() = {
        "EVMETO_PROGRAM", "", "EVMETO_TITLE|EVMETO_DATE|EVMETO_DEPART|EVMETO_INSTITUTE|EVMETO_AUTHOR|IMAGE1",
        "EVMETO_INTRODUCTION|IMAGE1", "EVMETO_SUM_MODEL", "IMAGE1|IMAGE2", "EVMETO_SUM_POLYMER",
        "EVMETO_CONDITION_FLPK", "EVMETO_CONDITION_COOL", "EVMETO_CONDITION_WARP", "EVMETO_RESULT_FLOW",
        "EVMETO_RESULT_PACK", "EVMETO_RESULT_COOL", "EVMETO_RESULT_WARP", "SIMPE_NOTE",
        Figure, Figure, Figure, Figure, Figure, Figure, Figure}

    ''' <summary>
    ''' IMAGE tags become empty placeholders found by their alt text; other tags become the text of
    ''' a shape.
    ''' </summary>
    Private Shared Function Shape(ByVal Tag As String) As XElement
        If Tag.StartsWith("IMAGE") Then
            Return <shape alt=<%= Tag %> left="36" top="90" width="300" height="200"/>
        End If
        Return <shape left="36" top="20" width="648" height="60"><%= Tag %></shape>
    End Function

    <Fact>
    Public Sub CreateFileFillsTheTemplate()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Dim Template As String = Path.Combine(Dir, "template.xml")
        Dim Data As String = Path.Combine(Dir, "report.cnt")
        Dim Output As String = Path.Combine(Dir, "out.xml")
        ' Empty tags are skipped, which leaves slide 2 with no shapes.
        Dim Presentation As New XElement("presentation",
            SlideTags.Select(Function(Tags) New XElement("slide", Tags.Split("|"c).Where(Function(Tag) Tag <> "").Select(AddressOf Shape))))
        Presentation.Save(Template)
        ' These are empty files for the data's paths. lost.png is never created, and warp.avi is
        ' absent until the second run, so the missing-file cases are exercised.
        Dim Files As String() = {"cover.png", "a_PT_P_1_Temp.png", "a_PT_P_2_Skip.png", "a_PT_P_3_Pressure.png",
            "a_FLOW_Fill.png", "a_FLOW_Speed.png", "a_WARP_Deflection.png", "gate.png", "flow.avi", "model1.png", "model2.png"}
        For Each Name In Files
            File.WriteAllText(Path.Combine(Dir, Name), "")
        Next
        Dim D As String = Dir & "/"
        ' Each picture section starts with an entry count, and the Skip entry's leading 0 drops
        ' it. The lines under [Files] list the cover, movie and model paths.
        Dim Lines As String() = {
            "2009 1.0", "[Cover]", "Cover Study", "2026-01-02", "Molding", "Institute", "Author",
            "[Introduction]", "Intro one", "Intro two", "[Summary]", "Summary", "[Note]", "The note", "",
            "[Figures_PT]", "3",
            "1 0 " & D & "a_PT_P_1_Temp.png", "Temp desc", "@@@@@@@@@@@@",
            "0 0 " & D & "a_PT_P_2_Skip.png", "Skip desc", "@@@@@@@@@@@@",
            "1 0 " & D & "a_PT_P_3_Pressure.png", "Pressure desc", "@@@@@@@@@@@@",
            "[Figures_MV]", "3",
            "1 0 0 0 0 " & D & "a_FLOW_Fill.png", "Fill desc", "@@@@@@@@@@@@",
            "1 0 0 0 0 " & D & "a_FLOW_Speed.png", "Speed desc", "@@@@@@@@@@@@",
            "1 0 0 0 0 " & D & "a_WARP_Deflection.png", "Deflection desc", "@@@@@@@@@@@@",
            "[Figures_ADD]", "2",
            "1 Gate | " & D & "gate.png", "Gate desc", "@@@@@@@@@@@@",
            "1 Lost | " & D & "lost.png", "Lost desc", "@@@@@@@@@@@@",
            "[Files]", D & "cover.png", D & "flow.avi", D & "warp.avi", D & "model2.png", D & "model1.png",
            "[Program]", "Program", "[INFO_MODEL]", "Model", "[INFO_MATERIAL]", "Material",
            "[INFO_PROCESS_FLPK]", "Fill and pack", "[INFO_PROCESS_COOL]", "Cool", "[INFO_PROCESS_WARP]", "Warp",
            "[SUMMARY_FLOW]", "Flow result", "[SUMMARY_PACK]", "Pack result", "[SUMMARY_COOL]", "Cool result",
            "[SUMMARY_WARP]", "Warp result", "[EOF]"}
        File.WriteAllLines(Data, Lines)

        ' The save is done before the final COM release, which throws on the stand-in's objects.
        Assert.Throws(Of ArgumentException)(Sub() Call New PPTReport().CreateFile(Template, Data, Output))

        Dim Slides As XElement() = XElement.Load(Output).Elements("slide").ToArray()
        Dim ShapeAt = Function(Slide As Integer, Shape As Integer) Slides(Slide - 1).Elements("shape")(Shape - 1)

        Assert.Equal("Program", ShapeAt(1, 1).Value)
        Assert.Equal({"Cover Study", "2026-01-02", "Molding", "Institute", "Author"}, Slides(2).Elements("shape").Take(5).Select(Function(S) S.Value))
        ' The CR joining the intro lines survives the reload only because SaveAs entitizes it.
        Assert.Equal("Intro one" & vbCr & "Intro two", ShapeAt(4, 1).Value)
        Assert.Equal("Flow result", ShapeAt(11, 1).Value)
        Assert.Equal("The note", ShapeAt(15, 1).Value)
        ' The cover picture is added after the cover slide's six template shapes and again after
        ' the introduction slide's two.
        Assert.Equal(D & "cover.png", ShapeAt(3, 7).@picture)
        Assert.Equal(D & "cover.png", ShapeAt(4, 3).@picture)
        ' model2.png is listed before model1.png under [Files], yet model1 fills IMAGE1, so list
        ' order does not decide which placeholder each picture fills.
        Assert.Equal(D & "model1.png", ShapeAt(6, 3).@picture)
        Assert.Equal(D & "model2.png", ShapeAt(6, 4).@picture)

        ' Two kept PT_P pictures give two slides. Empty sections show No Data. The flow movie takes
        ' the flow slide and its pictures follow. The user picture whose file is missing is dropped.
        Assert.Equal(25, Slides.Length)
        ' Slides from 16 on are figure slides. Shape 1 is the title, which is cut from the file
        ' name as in ReadingTests, or is No Data.
        Assert.Equal({"Temp", "Pressure", "No Data", D & "flow", "Fill", "Speed", "No Data", "No Data", "Deflection", "Gate"},
                     Slides.Skip(15).Select(Function(S) S.Elements("shape")(0).Value))
        Assert.Equal({"Temp desc", "Pressure desc", "", "", "Fill desc", "Speed desc", "", "", "Deflection desc", "Gate desc"},
                     Slides.Skip(15).Select(Function(S) S.Elements("shape")(1).Value))
        Assert.Equal(D & "a_PT_P_1_Temp.png", ShapeAt(16, 4).@picture)
        Assert.Equal(D & "a_PT_P_3_Pressure.png", ShapeAt(17, 4).@picture)
        Assert.Equal(D & "flow.avi", ShapeAt(19, 4).@media)
        Assert.Equal(D & "a_FLOW_Fill.png", ShapeAt(20, 4).@picture)
        Assert.Equal(D & "gate.png", ShapeAt(25, 4).@picture)
        ' Slide 18, a No Data slide, keeps only its three template shapes.
        Assert.Equal(3, Slides(17).Elements("shape").Count())

        ' A movie with no pictures of its section takes the section's one slide, under its own title.
        File.WriteAllText(D & "warp.avi", "")
        ' Keeps the lines through [Figures_MV], gives a count of 0, then resumes at [Figures_ADD],
        ' dropping every movie-section entry.
        Dim NoMovieSectionPictures As String() = Lines.Take(Array.IndexOf(Lines, "[Figures_MV]") + 1).Concat({"0"}).Concat(Lines.Skip(Array.IndexOf(Lines, "[Figures_ADD]"))).ToArray()
        File.WriteAllLines(Data, NoMovieSectionPictures)
        ' CreateFile overwrites Output, so the reload sees only this run.
        Assert.Throws(Of ArgumentException)(Sub() Call New PPTReport().CreateFile(Template, Data, Output))
        Slides = XElement.Load(Output).Elements("slide").ToArray()
        ' Fill and Speed are gone while the flow movie keeps its slide, making 23 slides in all.
        Assert.Equal({"Temp", "Pressure", "No Data", D & "flow", "No Data", "No Data", D & "warp", "Gate"},
                     Slides.Skip(15).Select(Function(S) S.Elements("shape")(0).Value))
        Assert.Equal(D & "warp.avi", ShapeAt(22, 4).@media)
    End Sub

End Class
