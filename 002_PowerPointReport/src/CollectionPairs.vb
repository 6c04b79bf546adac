#Region "Imports"

Imports System.Collections.Specialized

#End Region

''' <summary> 
''' Manages a collection of string values and provides search methods for items in the collection
''' </summary> 
''' <remarks></remarks> 
Public Class CollectionPairs

#Region "Enum"

    ''' <summary> 
    ''' Used in function calls to specify which value (key or value) that will be returned from the key/value pair
    ''' </summary> 
    ''' <remarks></remarks> 
    Public Enum CollectionPairsReturnValue
        ''' <summary> 
        ''' Indicates that the returned value from a key/value setting should be the value for the key/value pair 
        ''' </summary> 
        ''' <remarks></remarks> 
        Value
        ''' <summary> 
        ''' Indicates that the returned value from a key/value setting should be the key for the key/value pair 
        ''' </summary> 
        ''' <remarks></remarks> 
        Key
    End Enum

#End Region

#Region "Private Members"

    Protected _sortItems As Boolean

    ''' <summary>
    ''' StringDictionary keys are case-insensitive and stored in lower case. Adding a duplicate key
    ''' or a Nothing key throws.
    ''' </summary>
    Protected _Pairs As New StringDictionary

    ''' <summary>
    ''' Defaults to Value when no constructor sets it, so Item and GetByIndex then return values.
    ''' </summary>
    Protected _ReturnValue As CollectionPairsReturnValue


#End Region

#Region " Constructors "

    ''' <summary> 
    ''' Initializes a new instance of the CollectionPairs object
    ''' </summary> 
    ''' <remarks></remarks> 
    Public Sub New()
        ' Default constructor 
    End Sub

    ''' <summary> 
    ''' Initializes a new instance of the CollectionPairs object
    ''' </summary> 
    ''' <param name="SortItems">A Boolean value used to determine if the collection will sort the keys.</param> 
    ''' <remarks></remarks> 
    Public Sub New(ByVal SortItems As Boolean)
        ' Initialize the CollectionPairs object with automatic sorting indicated by the passed boolean value 
        Me._sortItems = SortItems
    End Sub

    ''' <summary> 
    ''' Initializes a new instance of the CollectionPairs object
    ''' </summary> 
    ''' <param name="SortItems">A Boolean value used to determine if the collection will sort the keys.</param> 
    ''' <param name="ReturnValue">A CollectionPairsReturnValue value that specifies the default return value</param> 
    ''' <remarks></remarks> 
    Public Sub New(ByVal SortItems As Boolean, ByVal ReturnValue As CollectionPairsReturnValue)
        ' Initialize the CollectionPairs object with automatic sorting indicated by the passed boolean value 
        ' and the default return value.
        Me._sortItems = SortItems
        Me._ReturnValue = ReturnValue
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Reads a value from the key/value pair collection
    ''' </summary>
    ''' <param name="key">Key used to find the returning value and an index defines wich value must be returned</param>
    Public Overloads ReadOnly Property item(ByVal key As String, ByVal ReturnValue As CollectionPairsReturnValue) As String
        Get
            ' The second argument does not change the result; see GetValue for a string key.
            Return Me.GetValue(key, ReturnValue)
        End Get
    End Property


    ''' <summary>
    ''' Reads a value from the key/value pair collection
    ''' </summary>
    ''' <param name="key">Key used to find the returning value</param>
    Public Overloads ReadOnly Property Item(ByVal key As String) As String
        Get
            Return Me.GetValue(key, Me._ReturnValue)
        End Get
    End Property

    ''' <summary>
    ''' Reads a value from the key/value pair collection
    ''' </summary>
    ''' <param name="Index">Index used to find the returning value</param>
    Public Overloads ReadOnly Property GetByIndex(ByVal Index As Integer) As String
        Get
            Return (Me.GetValue(Index, Me._ReturnValue))
        End Get
    End Property
#End Region


#Region " Private Methods "

    ''' <summary>
    ''' The return-kind argument is not read here. A key lookup always yields the stored value, or
    ''' Nothing when the key is absent.
    ''' </summary>
    Protected Overloads Function GetValue(ByVal key As String, ByVal ReturnValue As CollectionPairsReturnValue) As String
        ' Return the value stored for the key
        Try
            Return Me._Pairs(key)
        Catch ex As System.NullReferenceException
            ' Do nothing - the string will be returned empty
        End Try
    End Function

    Protected Overloads Function GetValue(ByVal Index As Integer, ByVal ReturnValue As CollectionPairsReturnValue) As String
        ' Return either the key or the value based on the index enumeration value passed into the method 
        Try
            ' On an empty collection this is a zero-length array, so any index throws
            ' IndexOutOfRangeException, which the handler below does not catch.
            Dim keys(Me._Pairs.Count - 1) As String
            ' Keys come out lower-cased and in hash-table order, sorted when the collection was made
            ' to sort its keys. After further adds, the same index may point to a different pair.
            Me._Pairs.Keys.CopyTo(keys, 0)
            If Me._sortItems Then Array.Sort(keys)
            ' A returned key is the lower-case form, not the text passed to Add.
            If ReturnValue = CollectionPairsReturnValue.Key Then
                Return keys(Index)
            Else
                Return Me._Pairs.Item(keys(Index))
            End If
        Catch ex As System.NullReferenceException
            ' Do nothing - the string will be returned empty
        End Try
    End Function

#End Region

#Region " Public Methods "

    ''' <summary> 
    ''' Add a key value pair to the collection
    ''' </summary> 
    ''' <param name="key">Key to be added to the collection</param> 
    ''' <param name="value">Value to be added to the collection</param> 
    ''' <remarks></remarks> 
    Public Overloads Sub Add(ByVal key As String, ByVal value As String)
        ' Add the key/value pair
        Me._Pairs.Add(key, value)
    End Sub


    ''' <summary> 
    ''' Checks to see if a string value for the key is contained in the collection 
    ''' </summary> 
    ''' <param name="key">Key to be located in the collection</param> 
    ''' <returns>
    ''' True if the key is located in the collection, otherwise 
    ''' false will be returned.
    ''' </returns> 
    ''' <remarks></remarks> 
    Public Function Contains(ByVal key As String) As Boolean
        ' Matching ignores case, so "Title" and "TITLE" find the same entry.
        Return Me._Pairs.ContainsKey(key)
    End Function

#End Region

End Class
