Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions

#Region " NumberedObjectList "
''' <summary>
''' Extends the NamedTimestampedObjectList class by adding methods specific to NumberedObject and its descendants. This class is used as a base for many recipe domain objects.
''' </summary>
''' <typeparam name="T"></typeparam>
Public Class NumberedObjectList(Of T As NumberedObject)
    Inherits NamedTimestampedObjectList(Of T)

#Region " Public Methods "

    ''' <summary>
    ''' Checks for an object with the specified number in the list.
    ''' </summary>
    ''' <param name="Number">The number of the object you are checking for.</param>
    ''' <returns>Ture if the object was found in the list, False otherwise.</returns>
    Overloads Function Contains(ByVal Number As Integer) As Boolean
        Dim bRetVal As Boolean = False

        ' This is a linear scan. The list may hold duplicate numbers, and the first match ends the
        ' search.
        For Each obj As NumberedObject In Me
            If obj.Number = Number Then
                bRetVal = True
                Exit For
            End If
        Next

        Return bRetVal
    End Function

    ''' <summary>
    ''' Looks for and returns an object with the specified number
    ''' </summary>
    ''' <param name="Number">The number of the object.</param>
    ''' <value>The number of the object.</value>
    ''' <returns>Reference to the object.</returns>
    Overloads ReadOnly Property ItemByNumber(ByVal Number As Integer) As T
        Get
            Dim oObject As T = Nothing

            ' Returns the first object in list order that has the number, or Nothing when none
            ' matches.
            For Each obj As NumberedObject In Me
                If obj.Number = Number Then
                    oObject = obj
                    Exit For
                End If
            Next

            Return oObject
        End Get
    End Property

    ''' <summary>
    ''' Returns a list containing only active objects from this list.
    ''' </summary>
    ''' <returns>A list containing only active objects from this list.</returns>
    Overloads Function GetActive() As NumberedObjectList(Of T)
        Dim oList As New NumberedObjectList(Of T)
        ' The base result is re-wrapped so callers keep the by-number Contains and ItemByNumber
        ' members.
        oList.AddRange(MyBase.GetActive)
        Return oList
    End Function

    ''' <summary>
    ''' Returns a list containing only disabled objects from this list.
    ''' </summary>
    ''' <returns>A list containing only disabled objects from this list.</returns>
    Overloads Function GetDisabled() As NumberedObjectList(Of T)
        Dim oList As New NumberedObjectList(Of T)
        oList.AddRange(MyBase.GetDisabled)
        Return oList
    End Function

    ''' <summary>
    ''' Returns a list containing objects modified after the specified date.
    ''' </summary>
    ''' <param name="TargetDate">The date you wish to check against.</param>
    ''' <returns>A list containing objects modified after the specified date.</returns>
    Overloads Function GetModifiedSince(ByVal TargetDate As Date) As NumberedObjectList(Of T)
        Dim oList As New NumberedObjectList(Of T)
        oList.AddRange(MyBase.GetModifiedSince(TargetDate))
        Return oList
    End Function

    ''' <summary>
    ''' Retrieves the first available object number in the list. Starts with the start number and increments until it finds a number not used. 
    ''' </summary>
    ''' <param name="StartNumber">The number you wish to start with.</param>
    ''' <returns>The first available object number in the list.</returns>
    Function GetNextAvailableNumber(Optional ByVal StartNumber As Integer = 1)
        ' A separate flag marks when the loop below has found an unused number.
        Dim nNextAvailNumber As Integer = 0
        Dim bFound As Boolean = False
        ' Assigning through the indexer instead of Add means duplicate numbers overwrite one key
        ' rather than throwing.
        Dim oHashTable As New Dictionary(Of Integer, Boolean)(Count)

        'loop through all the items in the collection and put them in a hash table
        For Each x As NumberedObject In Me
            oHashTable(x.Number) = True
        Next

        Dim nNumberToTry As Integer = StartNumber
        Dim bFlagExists As Boolean = False

        'check the hash table for the value
        While Not bFound
            ' Only the presence of the key matters, not the stored flag. With numbers {1, 2, 4},
            ' StartNumber 1 gives 3 and StartNumber 4 gives 5.
            If Not (oHashTable.TryGetValue(nNumberToTry, bFlagExists)) Then
                'value was not found in the hash table
                nNextAvailNumber = nNumberToTry
                bFound = True
            Else
                nNumberToTry += 1
            End If
        End While

        Return nNextAvailNumber
    End Function

#End Region

End Class
#End Region
