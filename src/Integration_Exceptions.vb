#Region "Database Exceptions"
''' <summary>
''' Abstract root for these exceptions; subclasses supply only a fixed message, and the optional
''' processed marker travels in the Data dictionary.
''' </summary>
<Serializable()> _
Public MustInherit Class Base_Exception
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
    ''' <summary>
    ''' A True flag makes ErrorHandler_Helper log this exception without emailing. Clearing Data
    ''' first removes any earlier value.
    ''' </summary>
    Public Sub New(ByVal msg As String, ByVal isHasProcessed As Boolean)
        MyBase.New(msg)
        If (isHasProcessed) Then
            Me.Data.Clear()
            ' The marker is stored as the string "True" (Boolean.TrueString), not as a Boolean, so
            ' readers of Data must compare it as text.
            Me.Data.Add(ErrorHandler_Helper.HAS_PROCESSED, Boolean.TrueString)
        End If
    End Sub

End Class
<Serializable()> _
Public Class Database_Exception
    Inherits Base_Exception

    Private Const DEFAULT_MSG As String = "Database unavailable."

    Public Sub New()
        MyBase.New(DEFAULT_MSG)
    End Sub
    ''' <summary>
    ''' Passing False adds no Data entry, giving the same result as the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal isHasProcessed As Boolean)
        MyBase.New(DEFAULT_MSG, isHasProcessed)
    End Sub

End Class
#End Region


''' <summary>
''' Follows the same pattern as Database_Exception, differing only in its default message.
''' </summary>
<Serializable()> _
Public Class Configuration_Exception
    Inherits Base_Exception

    Private Const DEFAULT_MSG As String = "Missing database configuration."

    Public Sub New()
        MyBase.New(DEFAULT_MSG)
    End Sub

    Public Sub New(ByVal isHasProcessed As Boolean)
        MyBase.New(DEFAULT_MSG, isHasProcessed)
    End Sub

End Class
