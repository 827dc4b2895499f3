Imports System.IO

Namespace Global.TorreTo.Base

    ''' <summary>
    ''' Converts between the values a data source holds and the types of the properties they are bound
    ''' to: enums as integers, Guids, pictures as bytes, and missing values as DBNull.
    ''' </summary>
    Public NotInheritable Class ValueConverter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Converts a stored value to the property type. The value must not be DBNull.
        ''' </summary>
        Public Shared Function FromData(ByVal Value As Object, ByVal TargetType As Type) As Object
            If TargetType.IsInstanceOfType(Value) Then Return Value
            If TargetType.IsEnum Then Return [Enum].ToObject(TargetType, Convert.ToInt64(Value))
            If TargetType Is GetType(Guid) Then
                If TypeOf Value Is Byte() Then Return New Guid(DirectCast(Value, Byte()))
                Return New Guid(Value.ToString())
            End If
            If GetType(System.Drawing.Image).IsAssignableFrom(TargetType) Then
                ' The stream stays open, as System.Drawing reads from it for the life of the image.
                Return System.Drawing.Image.FromStream(New MemoryStream(DirectCast(Value, Byte())))
            End If
            If TargetType Is GetType(String) Then Return Convert.ToString(Value)
            Return Convert.ChangeType(Value, TargetType)
        End Function

        ''' <summary>
        ''' Converts a property value to what is stored: Nothing, Guid.Empty and Date.MinValue become
        ''' DBNull, enums their number and pictures their bytes (PNG when the source format can't be
        ''' written).
        ''' </summary>
        Public Shared Function ToData(ByVal Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Guid AndAlso DirectCast(Value, Guid) = Guid.Empty Then Return DBNull.Value
            If TypeOf Value Is Date AndAlso DirectCast(Value, Date) = Date.MinValue Then Return DBNull.Value
            If TypeOf Value Is [Enum] Then Return Convert.ToInt32(Value)
            If TypeOf Value Is System.Drawing.Image Then
                Dim img As System.Drawing.Image = DirectCast(Value, System.Drawing.Image)
                Using ms As New MemoryStream
                    Try
                        img.Save(ms, img.RawFormat)
                    Catch ex As Exception
                        ms.SetLength(0)
                        img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                    End Try
                    Return ms.ToArray()
                End Using
            End If
            Return Value
        End Function

        ''' <summary>
        ''' The database type of a property type, so a NULL is sent with the right type.
        ''' </summary>
        Public Shared Function DataType(ByVal PropertyType As Type) As DbType
            If PropertyType.IsEnum Then Return DbType.Int32
            If GetType(System.Drawing.Image).IsAssignableFrom(PropertyType) OrElse PropertyType Is GetType(Byte()) Then Return DbType.Binary
            Select Case Type.GetTypeCode(PropertyType)
                Case TypeCode.Boolean : Return DbType.Boolean
                Case TypeCode.Int16, TypeCode.Int32 : Return DbType.Int32
                Case TypeCode.Int64 : Return DbType.Int64
                Case TypeCode.DateTime : Return DbType.DateTime
                Case TypeCode.Decimal : Return DbType.Decimal
                Case TypeCode.Double, TypeCode.Single : Return DbType.Double
            End Select
            If PropertyType Is GetType(Guid) Then Return DbType.Guid
            Return DbType.String
        End Function

    End Class

End Namespace
