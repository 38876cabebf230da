' Pairs a message text with a MessageType, both fixed at construction, and compares messages by
' value over both fields.
Namespace Common.String


#Region " Message "

    ''' <summary>
    ''' Represents a message. These are used for validation errors as well.
    ''' </summary>
    Public Class Message

        Private _MessageString As String
        Private _MessageType As MessageType

        Public Sub New(ByVal messageString As String, ByVal messageType As MessageType)
            _MessageString = messageString
            _MessageType = messageType
        End Sub


        Public ReadOnly Property MessageString() As String
            Get
                Return _MessageString
            End Get
        End Property

        Public ReadOnly Property TypeOfMessage() As MessageType
            Get
                Return _MessageType
            End Get
        End Property


#Region " overloads "

        ''' <summary>
        ''' This overloads rather than overrides, so only calls bound to a Message argument use it;
        ''' calls through Object get the inherited reference comparison. Two messages are equal when
        ''' they have the same exact runtime type, the same text by ordinal case-sensitive
        ''' comparison, and the same MessageType. A derived class instance therefore never equals a
        ''' plain Message.
        ''' </summary>
        Public Overloads Function Equals(ByVal obj As Message) As Boolean


            Dim retval As Boolean
            Dim objT As Message
            Dim differentStrings As Boolean

            If Me Is obj Then
                retval = True
            ElseIf obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
                retval = False
            Else
                objT = CType(obj, Message)

                differentStrings = Not String.Equals(Me.MessageString, objT.MessageString)

                If differentStrings Then
                    retval = False
                ElseIf Not (Me.TypeOfMessage = objT.TypeOfMessage) Then
                    retval = False
                Else
                    retval = True
                End If
            End If
            Return retval

        End Function

        ''' <summary>
        ''' Hashes the same two values that Equals compares, so equal messages give the hash
        ''' function identical inputs.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return iRing.Utilities.HashCodes.CreateHashCode(MessageString, TypeOfMessage)
        End Function
#End Region


#Region "Nested Types"

        ''' <summary>
        ''' None is 0, the value a MessageType field holds when unset.
        ''' </summary>
        Public Enum MessageType
            None
            Err
            Warning
            Info
        End Enum

#End Region

    End Class

#End Region

End Namespace
