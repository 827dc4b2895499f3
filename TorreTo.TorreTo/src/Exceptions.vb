''' <summary>
''' Holds the generic excepion for interopperability purposes.
''' </summary>
Public Class Exceptions

    ''' <summary>
    ''' This is the generic exception about anything not handled by default exceptions
    ''' provided in the .net framework. It can be thrown anywhere in the framework.
    ''' </summary>
    Public Class GenericException : Inherits Exception

        ''' <summary>
        ''' Creates a new GenercException.
        ''' </summary>
        ''' <param name="Message">The message to be presented with the exception details.</param>
        ''' <param name="Source">Always set this to indicate which object/part threw the exception.</param>
        Public Sub New(ByVal Message As String, ByVal Source As String)

            ' Source is set after the base constructor and replaces the default, which would
            ' otherwise name the throwing assembly. Callers pass an identifier such as
            ' "TorreTo.Log".
            MyBase.New(Message)

            MyBase.Source = Source

        End Sub

    End Class

End Class

'----------------------------------------
'A GenericException is to be used anywhere
'where the default exceptions do not fit.
'Use only when needed as to not create
'unnecesasry classes.
'The default constructor must always be
'used to set the Source.
'----------------------------------------
