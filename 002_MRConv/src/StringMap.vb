''' <summary>
''' Maps string keys to string values with two parallel arrays searched linearly, using slots 1 to
''' mapSize and leaving slot 0 empty. addElement overwrites an existing key or grows both arrays by
''' one, while the lookups return the value, the index or a flag.
''' </summary>
Public Class StringMap

    Dim nameList() As String
    Dim elementList() As String
    Dim mapSize As Integer = 0

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Changes only the count the loops use, and the arrays keep their length.
    ''' </summary>
    Public Sub setsize(ByVal sz As Integer)
        mapSize = sz
    End Sub

    Public Function getSize() As Integer
        getSize = mapSize
    End Function

    Public Sub addElement(ByVal name As String, ByVal value As String)
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim nameIndex As Integer
        Dim i As Integer = 1
        ' Before the first add both arrays are Nothing, but mapSize is 0, so the loop body never
        ' runs.
        Do While (nameFound = False And i <= mapSize)
            If nameList(i) = name Then
                nameIndex = i
                nameFound = True
            Else
                i = i + 1
            End If
        Loop

        ' Adding "a"→"x", "b"→"y" and then "a"→"z" leaves size 2 with "a" mapped to "z".
        If nameFound Then
            elementList(nameIndex) = value
            Exit Sub
        End If

        ' if the name was not found - add a new element to the map
        mapSize = mapSize + 1
        ReDim Preserve nameList(mapSize)
        ReDim Preserve elementList(mapSize)
        nameList(mapSize) = name
        elementList(mapSize) = value
    End Sub

    Public Sub ClearElement(ByVal name As String)
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            If nameList(i) = name Then
                nameFound = True
                ' Only the key is blanked: the value stays, and the slot is still counted in
                ' mapSize.
                nameList(i) = ""
                Exit Sub
            Else
                i = i + 1
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Returns the value of the first matching key as Object, or Nothing when absent. contains
    ''' relies on that Nothing, so a stored Nothing value reads as absent.
    ''' </summary>
    Public Function findElement(ByVal name As String)
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            If nameList(i) = name Then
                nameFound = True
                Return elementList(i)
            Else
                i = i + 1
            End If
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the 1-based slot of the key, or -1 when absent.
    ''' </summary>
    Public Function getElementIndex(ByVal name As String) As Integer
        ' check if such name has already added
        Dim nameFound As Boolean
        Dim i As Integer = 1
        Do While (nameFound = False And i <= mapSize)
            If nameList(i) = name Then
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

    Public Function contains(ByVal name As String) As Boolean
        If findElement(name) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function getKey(ByVal i As Integer) As String
        Return nameList(i)
    End Function

End Class
