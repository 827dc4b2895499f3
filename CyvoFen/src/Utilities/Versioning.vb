Imports System
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient


Namespace Utilities
''' <summary>
''' Runs the SQL scripts embedded as resources against one database in three phases: tables,
''' versioned objects, then triggers. Each phase commits on its own, so a later phase failing leaves
''' earlier phases applied.
''' </summary>
Public Class Versioning
    ''' <summary>
    ''' This method will go through and update the portal tables and sprocs
    ''' and run them.  It will check all the files and see if there are any that
    ''' match the pattern and match the name.  It will check the extended properties
    ''' the sprocs have attached to see if they meed the new versions.  If a newer version
    ''' is available it will replace them.  Otherwise it will skip these files and continue
    ''' on with processing.  If there are errors either in the sql or the update files it
    ''' will throw an exception to the calling method.  To guarantee database integrity
    ''' an all or nothing approach is used.
    ''' </summary>
    ''' <param name="connectionString">Connection to the Portal database.</param>
    ''' <returns>true if successful or false if there where failures</returns>
    Public Shared Function UpdatePortalDatabase(ByVal connectionString As String) As Boolean
        ' First thing is to update the tables
        If Not (UpdateTables(connectionString, "sql_portal_")) Then
            Return False
        End If

        ' Second thing is to update the sprocs if need be
        If Not (UpdateSprocs(connectionString, "sql_versioned_portal_")) Then
            Return False
        End If

        ' third thing is to update the triggers
        If Not (UpdateTriggers(connectionString, "sql_trigger_portal_")) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' This method will go through and update the recipe tables and sprocs
    ''' and run them.  It will check all the files and see if there are any that
    ''' match the pattern and match the name.  It will check the extended properties
    ''' the sprocs have attached to see if they meed the new versions.  If a newer version
    ''' is available it will replace them.  Otherwise it will skip these files and continue
    ''' on with processing.  If there are errors either in the sql or the update files it
    ''' will throw an exception to the calling method.  To guarantee database integrity
    ''' an all or nothing approach is used.
    ''' </summary>
    ''' <param name="connectionString">Connection to the Recipe database</param>
    ''' <returns>true if successful or false if there where failures</returns>
    Public Shared Function UpdateRecipeDatabase(ByVal connectionString As String) As Boolean
        ' First thing is to update the tables
        If Not (UpdateTables(connectionString, "sql_recipe_")) Then
            Return False
        End If

        ' Second thing is to update the sprocs if need be
        If Not (UpdateSprocs(connectionString, "sql_versioned_recipe_")) Then
            Return False
        End If

        ' third thing is to update the triggers
        If Not (UpdateTriggers(connectionString, "sql_trigger_recipe_")) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A helper method to update the table structures of the recipe and portal databases.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    ''' <param name="fileNameFilter">The filter to select the files.</param>
    ''' <returns>True if successful and false on failure.</returns>
    Public Shared Function UpdateTables(ByVal connectionString As String, _
        ByVal fileNameFilter As String) As Boolean

        ' Pull all the sql files
        Dim success As Boolean = True
        ' Resource keys are lowercased before the prefix test, so the filter must be lowercase or
        ' nothing matches. No match leaves an empty set, which commits an empty transaction and
        ' returns True.
        Dim myResourceSet As System.Resources.ResourceSet = My.Resources.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, True, True)

        ' Create the enumerator to move around all the resources
        Dim enumerator As IDictionaryEnumerator = myResourceSet.GetEnumerator()

        ' Create an ordered list of all the the specified files
        Dim filesToUpdate As New SortedDictionary(Of String, String)()
        Dim filesToUpdateFound As Boolean = False
        While enumerator.MoveNext()
            If enumerator.Key.ToString().ToLower().StartsWith(fileNameFilter) Then
                ' Add throws on a duplicate key, so two resource names that differ only in case
                ' stop the phase before anything runs.
                filesToUpdate.Add(enumerator.Key.ToString().ToLower(), _
                    CType(enumerator.Value, String))
            End If
        End While

        ' Open the connection to the database
        Using connection As New SqlConnection(connectionString)
            connection.Open()

            ' Inside a transaction start going through and comparing and executing the 
            ' table creations
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Dim fileEnumerator As SortedDictionary(Of String, String).KeyCollection.Enumerator = filesToUpdate.Keys.GetEnumerator()

                ' go through and find the right file to update each time
                While fileEnumerator.MoveNext()
                    Dim currentFileName As String = fileEnumerator.Current

                    ' On a SqlException, ExecuteSql rolls back and rethrows, so the error leaves
                    ' this method as an exception rather than a False return.
                    If Not (ExecuteSql(connection, transaction, filesToUpdate(currentFileName))) Then
                        success = False
                        connection.Close()
                        connection.Dispose()
                        Exit Function
                    End If
                End While

                ' We have gone through all the dml, commit, verything is execute correctly
                transaction.Commit()
                filesToUpdateFound = True
            End Using
            connection.Close()
            connection.Dispose()
        End Using

        Return success
    End Function

    ''' <summary>
    ''' A helper method to updated the stored procedures on both databases.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    ''' <param name="fileNameFilter">The filter to select the files.</param>
    ''' <returns>True if successful and false on failure.</returns>
    Public Shared Function UpdateSprocs(ByVal connectionString As String, _
        ByVal fileNameFilter As String) As Boolean
        ' Pull all the sql files
        Dim success As Boolean = True
        Dim myResourceSet As System.Resources.ResourceSet = My.Resources.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, True, True)

        ' Create the enumerator to move around all the resources
        Dim enumerator As IDictionaryEnumerator = myResourceSet.GetEnumerator()

        ' Create an ordered list of all the the specified files
        Dim filesToUpdate As New SortedDictionary(Of String, String)()
        Dim filesToUpdateFound As Boolean = False
        Dim filesToSetExtendedProperty As New Dictionary(Of String, VersionedSql)()
        While enumerator.MoveNext()
            If enumerator.Key.ToString().ToLower().StartsWith(fileNameFilter) Then
                filesToUpdate.Add(enumerator.Key.ToString().ToLower(), _
                    CType(enumerator.Value, String))
            End If
        End While

        ' Open the connection to the database
        Using connection As New SqlConnection(connectionString)
            connection.Open()

            ' Inside a transaction start going through and comparing and executing the 
            ' table creations
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Dim fileEnumerator As SortedDictionary(Of String, String).KeyCollection.Enumerator = filesToUpdate.Keys.GetEnumerator()

                ' go through and find the right file to update each time
                While fileEnumerator.MoveNext()
                    Dim currentFileName As String = fileEnumerator.Current

                    ' Create the xml for the patch to prepare itself
                    Dim doc As New System.Xml.XmlDocument()
                    ' Each resource must be XML with a sqlDML root holding version, name and dml
                    ' elements. Malformed XML throws here. A missing element rolls back and
                    ' returns False.
                    doc.LoadXml(filesToUpdate(currentFileName))

                    ' Grab the XPath nodes.
                    Dim patchVersion As System.Xml.XmlNode = doc.SelectSingleNode("/sqlDML/version")
                    Dim Name As System.Xml.XmlNode = doc.SelectSingleNode("/sqlDML/name")
                    Dim dml As System.Xml.XmlNode = doc.SelectSingleNode("/sqlDML/dml")

                    If (patchVersion Is Nothing) OrElse _
                        (Name Is Nothing) OrElse _
                        (dml Is Nothing) Then

                        success = False
                        transaction.Rollback()
                        connection.Close()
                        connection.Dispose()
                        Exit Function
                    End If

                    ' Extract whats in the sql file right now and see if we need
                    ' to overwrite it.
                    Dim version As New VersionedSql()
                    ' The version text must be a whole number or Integer.Parse throws. The type
                    ' attribute is passed later as @level1type.
                    version.Version = Integer.Parse(patchVersion.FirstChild.Value)
                    version.Type = patchVersion.Attributes("type").Value
                    version.Name = Name.FirstChild.Value
                    version.Dml = dml.FirstChild.Value

                    ' Begin looking at the extended properties to see if we need to 
                    ' execute
                    Dim fileNeedsUpdating As Boolean = False
                    Dim currentVersion As Integer = -1
                    Using command As SqlCommand = connection.CreateCommand()
                        command.Connection = connection
                        command.Transaction = transaction
                        ' Reads the Version extended property from the object. It yields -1 when
                        ' the object does not exist or has no Version, so new objects always run.
                        command.CommandText = String.Format("SELECT ISNULL((SELECT value from sys.extended_properties ep WHERE " _
                            + "ep.major_id=OBJECT_ID(N'{0}') AND name=N'Version'),-1) As Value", _
                            version.BoxedName)
                        currentVersion = Integer.Parse(CType(command.ExecuteScalar(), String))
                        ' Only a newer patch runs. For example, installed 3 and patch 4 runs;
                        ' patch 3 or lower is skipped.
                        If (currentVersion = -1) OrElse (currentVersion < version.Version) Then
                            fileNeedsUpdating = True
                        End If
                    End Using

                    ' See if we need to run our update files.
                    If (fileNeedsUpdating) Then
                        If Not (Utilities.Versioning.ExecuteSql(connection, transaction, version.Dml)) Then
                            success = False
                            connection.Close()
                            connection.Dispose()
                            Exit Function
                        End If

                        ' Store this for later when we continue on and update the 
                        ' extended properties
                        filesToSetExtendedProperty.Add(currentFileName, version)
                    End If
                End While

                ' We have gone through all the dml, commit, verything is execute correctly
                transaction.Commit()
                filesToUpdateFound = True
            End Using
            connection.Close()
            connection.Dispose()
        End Using

        ' Now that we have completed 1st part of updating all the sprocs
        ' now we go through and set all the extended properties
        If (filesToUpdateFound) AndAlso (filesToSetExtendedProperty.Count > 0) Then
            Using connection As New SqlConnection(connectionString)
                connection.Open()

                Using transaction As SqlTransaction = connection.BeginTransaction()
                    ' Now we need to go through and update the extended properties in the
                    ' Sprocs
                    Dim fileEnumerator As Dictionary(Of String, VersionedSql).KeyCollection.Enumerator = filesToSetExtendedProperty.Keys.GetEnumerator()

                    ' go through and find the right file to update each time
                    While fileEnumerator.MoveNext()
                        Dim currentFileName As String = fileEnumerator.Current
                        ' sp_addextendedproperty fails if Version already exists on the object.
                        ' This works only because each versioned script drops and re-creates its
                        ' object, which removes the old property. The object must be in the dbo
                        ' schema.
                        Dim sql As String = "EXEC sys.sp_addextendedproperty" + _
                            String.Format(" @name  = N'Version'," + _
                            " @value = '{0}'," + _
                            " @level0type = N'SCHEMA'," + _
                            " @level0name = N'dbo'," + _
                            " @level1type = N'{1}'," + _
                            " @level1name = N'{2}';", _
                            filesToSetExtendedProperty(currentFileName).Version, _
                            filesToSetExtendedProperty(currentFileName).Type, _
                            filesToSetExtendedProperty(currentFileName).BoxedName.Trim("["c, "]"c))
                        If Not (ExecuteSql(connection, transaction, sql)) Then
                            success = False
                            connection.Close()
                            connection.Dispose()
                            Exit Function
                        End If
                    End While

                    ' Commit the transaction
                    transaction.Commit()
                End Using
                connection.Close()
                connection.Dispose()


            End Using
        End If


        Return success
    End Function

    Public Shared Function UpdateTriggers(ByVal connectionString As String, ByVal fileNameFilter As String) As Boolean
        ' Pull all the sql files
        Dim success As Boolean = True
        Dim myResourceSet As System.Resources.ResourceSet = My.Resources.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, True, True)

        ' Create the enumerator to move around all the resources
        Dim enumerator As IDictionaryEnumerator = myResourceSet.GetEnumerator()

        ' Create an ordered list of all the the specified files
        Dim filesToUpdate As New SortedDictionary(Of String, String)()
        Dim filesToUpdateFound As Boolean = False
        While enumerator.MoveNext()
            If enumerator.Key.ToString().ToLower().StartsWith(fileNameFilter) Then
                filesToUpdate.Add(enumerator.Key.ToString().ToLower(), _
                    CType(enumerator.Value, String))
            End If
        End While

        ' Open the connection to the database
        Using connection As New SqlConnection(connectionString)
            connection.Open()

            ' Inside a transaction start going through and comparing and executing the 
            ' table creations
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Dim fileEnumerator As SortedDictionary(Of String, String).KeyCollection.Enumerator = filesToUpdate.Keys.GetEnumerator()

                ' go through and find the right file to update each time
                While fileEnumerator.MoveNext()
                    Dim currentFileName As String = fileEnumerator.Current

                    If Not (ExecuteSql(connection, transaction, filesToUpdate(currentFileName))) Then
                        ' Close the connection
                        success = False
                        connection.Close()
                        connection.Dispose()
                        Exit Function
                    End If
                End While

                ' We have gone through all the dml, commit, verything is execute correctly
                transaction.Commit()
                filesToUpdateFound = True
            End Using
            connection.Close()
            connection.Dispose()
        End Using

        Return success
    End Function

    ''' <summary>
    ''' This will simply take a command and execute it against the connection and transaction
    ''' sent in.
    ''' </summary>
    ''' <param name="connection">The connection to the database.</param>
    ''' <param name="transaction">The transaction if there is one.</param>
    ''' <param name="value">The value to execute.</param>
    ''' <returns>returns true if successful and false if not.</returns>
    Public Shared Function ExecuteSql(ByRef connection As SqlConnection, _
        ByRef transaction As SqlTransaction, ByVal value As String) As Boolean
        Dim success As Boolean = True

        ' GO is a client batch separator, not T-SQL, so the text is split at every line that
        ' begins with the word GO, in any case. A line such as "GOTO label" does not split. Text
        ' after GO on that line starts the next batch.
        Dim regex As New Regex("^GO\b", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Dim strings() As String = regex.Split(value)

        Using command As SqlCommand = connection.CreateCommand()
            command.Connection = connection
            command.Transaction = transaction
            For Each dmlSql As String In strings
                ' Blank pieces are skipped, such as the text before the first GO or after the last
                ' one.
                If dmlSql.Trim() <> "" Then
                    command.CommandText = dmlSql
                    command.CommandType = Data.CommandType.Text
                    Try
                        command.ExecuteNonQuery()
                    Catch myError As SqlException
                        success = False
                        ' The caller's transaction is rolled back here before the rethrow, so no
                        ' caller can commit after a failed batch.
                        transaction.Rollback()
                        Throw
                    End Try
                End If
            Next
        End Using

        Return success
    End Function

    ''' <summary>
    ''' Holds one versioned script as read from its XML resource.
    ''' </summary>
    Private Structure VersionedSql
        Public Version As Integer
        Public Type As String
        Public Name As String
        Public Dml As String

        Public ReadOnly Property BoxedName() As String
            Get
                ' Strips every "[dbo]." and "dbo." so OBJECT_ID searches the default schema. A
                ' remaining dot gets brackets so it reads as part of one name. For example
                ' "dbo.usp_List" gives "usp_List", and "a.b" gives "[a.b]".
                Dim result As String = Name.Replace("[dbo].", "").Replace("dbo.", "")
                ' A name already ending in "]" is left as is, so "[dbo].[x.y]" becomes "[x.y]".
                If result.Contains(".") AndAlso Not (result.EndsWith("]")) Then
                    result = String.Format("[{0}]", result)
                End If
                Return result
            End Get
        End Property

    End Structure

End Class
End Namespace
