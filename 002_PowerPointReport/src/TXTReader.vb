' Reads a tab-delimited text file when constructed and sorts its rows by the first column. Rows
' tagged Header, Footer or ChartTitle with three or more columns append the text after "=" in
' their second column to the matching array. Other rows of that width become key/value pairs in a
' CollectionPairs. Shorter rows store their first column as both key and value. GetValueByKey and
' GetValueByIndex read the pairs, and the three properties return the arrays, which stay Nothing
' if no such row appears. Calling ParseObj again builds a new pair collection but keeps appending
' to the existing arrays.
#Region "Imports"

Imports System.IO
Imports System.Reflection
#End Region

Public Class TXTReader

    ''' <summary>
    ''' Set to a tab in LoadObjBody before any line is split.
    ''' </summary>
    Private Delimiter As Char = ""
    Private arrHeader() As String = Nothing
    Private arrFooter() As String = Nothing
    Private arrTitle() As String = Nothing
    Private PropertieCollection As CollectionPairs = Nothing

    Sub New(ByVal FileName As String)
        ParseObj(FileName)
    End Sub

#Region "Properties"

    Public ReadOnly Property Header() As String()
        Get
            Return arrHeader
        End Get
    End Property

    Public ReadOnly Property Footer() As String()
        Get
            Return arrFooter
        End Get
    End Property

    Public ReadOnly Property Title() As String()
        Get
            Return arrTitle
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Sub ParseObj(ByVal FileName As String)

        LoadObjBody(FileName)

    End Sub

    Public Function GetValueByKey(ByVal key As String) As String

        If PropertieCollection Is Nothing Then Return Nothing

        ' A missing key gives Nothing rather than an empty string; lookups ignore case because
        ' StringDictionary lower-cases keys.
        If PropertieCollection.Contains(key) = False Then Return Nothing

        Return PropertieCollection.Item(key)

    End Function

    Public Function GetValueByIndex(ByVal index As Integer) As String

        If PropertieCollection Is Nothing Then Return Nothing

        ' An index outside 0 to count-1 raises IndexOutOfRangeException, because GetValue catches
        ' only NullReferenceException.
        Return PropertieCollection.GetByIndex(index)

    End Function

#End Region

#Region "Private Methods"

    Private Sub LoadObjBody(ByVal FileName As String)

        Dim strLine As String
        Dim objStream As StreamReader = Nothing

        Delimiter = Chr(9)

        'Inizializzo Oggetto CollectionPairs
        PropertieCollection = New CollectionPairs

        Try
            ' Carico Database in Streaming 
            objStream = New StreamReader(FileName)
            ' Carico oggetti del Database
            Do Until objStream.EndOfStream

                strLine = objStream.ReadLine

                Dim arrTemp() As String
                Dim strCol() As String

                arrTemp = strLine.Split(Delimiter)

                ' The named-row cases need three or more columns. A row with one or two columns
                ' stores its first column as both key and value, once, so repeated such rows and
                ' blank lines are kept a single time.
                If (arrTemp.Length > 2) Then

                    Select Case arrTemp(0) 'row identifier

                        Case "Header"
                            If (arrHeader Is Nothing) Then
                                ReDim arrHeader(0)
                            Else
                                ' Grows the array by one slot, for example from indices 0..1 to
                                ' 0..2, so the new entry goes in the last index.
                                ReDim Preserve arrHeader(arrHeader.Length)
                            End If
                            ' For the row "Header<tab>Text=Sales<tab>x", strCol(1) is "Sales"; a
                            ' second column without "=" makes strCol(1) throw, and text after a
                            ' second "=" is dropped.
                            strCol = arrTemp(1).Split("=")
                            arrHeader(arrHeader.Length - 1) = strCol(1)

                        Case "Footer"

                            If (arrFooter Is Nothing) Then
                                ReDim arrFooter(0)
                            Else
                                ReDim Preserve arrFooter(arrFooter.Length)
                            End If
                            strCol = arrTemp(1).Split("=")
                            arrFooter(arrFooter.Length - 1) = strCol(1)

                        Case "ChartTitle"

                            If (arrTitle Is Nothing) Then
                                ReDim arrTitle(0)
                            Else
                                ReDim Preserve arrTitle(arrTitle.Length)
                            End If
                            strCol = arrTemp(1).Split("=")
                            arrTitle(arrTitle.Length - 1) = strCol(1)

                        ' StringDictionary.Add throws ArgumentException when a key repeats,
                        ' compared without case.
                        Case Else
                            ' Aggiungo proprieta'
                            PropertieCollection.Add(arrTemp(0), arrTemp(1))

                    End Select

                Else
                    ' must be throw e.g. the "report name"
                    If PropertieCollection.Contains(arrTemp(0)) = False Then PropertieCollection.Add(arrTemp(0), arrTemp(0))
                End If

            Loop

            objStream.Close()

        Catch ex As Exception

            If objStream IsNot Nothing Then objStream.Close()
            ' The exception message is the method name, LoadObjBody, with the original error as
            ' inner exception; rows read before the failure stay in the arrays and collection.
            Throw (New System.Exception(MethodInfo.GetCurrentMethod.Name, ex))

        End Try

    End Sub

#End Region

End Class
