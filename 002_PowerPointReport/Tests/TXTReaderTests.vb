' Checks how TXTReader loads a tab-separated settings file and how CollectionPairs orders sorted
' keys. Settings writes the lines to a new temporary file and returns its path. Load failures
' surface as an Exception named LoadObjBody that wraps the cause.
Imports System.IO
Imports PowerPointReport
Imports Xunit

Public Class TXTReaderTests

    Private Shared Function Settings(ParamArray Lines As String()) As String
        Dim Name As String = Path.GetTempFileName()
        File.WriteAllLines(Name, Lines)
        Return Name
    End Function

    <Fact>
    Public Sub NamedRowsFillTheirArraysAndOtherRowsAreKeyedEntries()
        ' Header, Footer and ChartTitle rows append the text after "=" in column two to Header,
        ' Footer and Title, in file order. Other rows map column one to column two.
        Dim Reader As New TXTReader(Settings(
            "Header" & vbTab & "Title=Sales" & vbTab & "x",
            "Footer" & vbTab & "Page=1" & vbTab & "x",
            "Header" & vbTab & "Region=North" & vbTab & "x",
            "ChartTitle" & vbTab & "Chart=Q1" & vbTab & "x",
            "Region" & vbTab & "West" & vbTab & "x",
            "Report name", "Report name", "", ""))
        Assert.Equal({"Sales", "North"}, Reader.Header)
        Assert.Equal({"1"}, Reader.Footer)
        Assert.Equal({"Q1"}, Reader.Title)
        ' Key lookup ignores case, and an absent key gives Nothing.
        Assert.Equal("West", Reader.GetValueByKey("REGION"))
        Assert.Equal("Report name", Reader.GetValueByKey("report name"))
        Assert.Null(Reader.GetValueByKey("Missing"))
        ' The values are sorted before comparing, so only which values indexes 0 to 2 hold is
        ' checked, not their order.
        Assert.Equal({"", "Report name", "West"}, {Reader.GetValueByIndex(0), Reader.GetValueByIndex(1), Reader.GetValueByIndex(2)}.OrderBy(Function(Value) Value))
    End Sub

    <Fact>
    Public Sub SortedPairsAreReadByIndexInKeyOrder()
        Dim Pairs As New CollectionPairs(True, CollectionPairs.CollectionPairsReturnValue.Key)
        For Each Key In {"Pear", "apple", "Melon", "cherry", "Banana"}
            Pairs.Add(Key, Key)
        Next
        ' Keys come back lower-case and in alphabetical order, whatever case they were added in.
        Assert.Equal({"apple", "banana", "cherry", "melon", "pear"}, Enumerable.Range(0, 5).Select(Function(Index) Pairs.GetByIndex(Index)))
    End Sub

    <Fact>
    Public Sub LoadFailuresNameLoadObjBodyWithTheCause()
        Dim NoEquals As Exception = Assert.Throws(Of Exception)(Function() New TXTReader(Settings("Header" & vbTab & "Title" & vbTab & "x")))
        Assert.Equal("LoadObjBody", NoEquals.Message)
        Assert.IsType(Of IndexOutOfRangeException)(NoEquals.InnerException)

        ' A random name in the temp directory names no file.
        Dim Missing As Exception = Assert.Throws(Of Exception)(Function() New TXTReader(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())))
        Assert.Equal("LoadObjBody", Missing.Message)
        Assert.IsType(Of FileNotFoundException)(Missing.InnerException)
    End Sub

End Class
