''' <summary>
''' Uses the same design as StringMap but is keyed by a pair of strings. Three parallel 1-based
''' arrays hold the first key, second key and value, and every lookup scans slots 1 to mapSize for a
''' slot where both keys match.
''' </summary>
Public Class ThirdStringMap

    Dim nameListA() As String
    Dim nameListB() As String
    Dim elementList() As String
    Dim mapSize As Integer = 0

    Public Sub New()

    End Sub

    Public Function getSize() As Integer
        getSize = mapSize
    End Function

    Public Sub addElement(ByVal nameA As String, ByVal nameB As String, ByVal value As String)
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim nameIndex As Integer
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            ' Both parts must match, so ("a","b") and ("a","c") are separate entries, while adding
            ' ("a","b") again replaces its value.
            If nameListA(i) = nameA And nameListB(i) = nameB Then
                nameIndex = i
                nameFound = True
            Else
                i = i + 1
            End If
        Loop

        If nameFound Then
            elementList(nameIndex) = value
            Exit Sub
        End If

        ' if the name was not found - add a new element to the map
        mapSize = mapSize + 1
        ' Each new pair grows all three arrays by one, keeping them at the same length, mapSize+1.
        ReDim Preserve nameListA(mapSize)
        ReDim Preserve nameListB(mapSize)
        ReDim Preserve elementList(mapSize)
        nameListA(mapSize) = nameA
        nameListB(mapSize) = nameB
        elementList(mapSize) = value
    End Sub


    ''' <summary>
    ''' Returns Object: the stored value, or Nothing when no slot matches both keys.
    ''' </summary>
    Public Function findElement(ByVal nameA As String, ByVal nameB As String)
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            If nameListA(i) = nameA And nameListB(i) = nameB Then
                nameFound = True
                Return elementList(i)
            Else
                i = i + 1
            End If
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' A pair stored with a Nothing value is reported as missing, since this tests the findElement
    ''' result.
    ''' </summary>
    Public Function contains(ByVal nameA As String, ByVal nameB As String) As Boolean
        If findElement(nameA, nameB) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    
    ''' <summary>
    ''' Returns the 1-based slot for the pair, or -1 when absent.
    ''' </summary>
    Public Function getElementIndex(ByVal nameA As String, ByVal nameB As String) As Integer
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            If nameListA(i) = nameA And nameListB(i) = nameB Then
                nameFound = True
                Return i
            Else
                i = i + 1
            End If
        Loop
        If nameFound = False Then
            Return -1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Expects i from 1 to getSize, and getFirstKey and getSecondKey together rebuild the pair at a
    ''' slot.
    ''' </summary>
    Public Function getFirstKey(ByVal i As Integer) As String
        Return nameListA(i)
    End Function

    Public Function getSecondKey(ByVal i As Integer) As String
        Return nameListB(i)
    End Function
End Class
