Option Strict On 
Option Explicit On

Imports AWEClientLibrary.WorldModel

Namespace Client
    ''' <summary>Stores incoming messages in a fifo style that drops the
    ''' least timely messages. A specified number determines the number
    ''' of remembered messages.
    ''' </summary>
    ''' <remarks>
    ''' This class has no interest in the deliverer (id), only the message
    ''' counts. Notice equal messages from different sources are treated
    ''' equally as far as this class is concerned.
    ''' </remarks>
    Public Class MessageHistory
        ''' <summary>
        ''' Maximum number of kept messages. With 0 or less, Add keeps nothing.
        ''' </summary>
        Dim length As Integer
        Dim history As System.Collections.ArrayList

        Public Sub New(ByVal length As Integer)
            Me.length = length
            Me.history = New System.Collections.ArrayList()
        End Sub

        ''' <summary>Adds a message to the history.</summary>
        ''' <param name="msg">A client message.</param>
        Public Sub Add(ByVal msg As MessageModel)
            history.Add(msg)
            ' Removing one entry is enough, because each Add grows the list by exactly one.
            If history.Count > length Then
                history.RemoveAt(0)
            End If
        End Sub

        ''' <summary>Gathers message history.</summary>
        ''' <returns>A copy of the message list that can be freely changed
        ''' without interfering with remembered objects. The newest message
        ''' comes first in the list.</returns>
        Public Function GetHistory() As System.Collections.ArrayList
            Dim copy As System.Collections.ArrayList
            ' The copy is shallow. The list can be changed freely, but the MessageModel objects
            ' are shared with the history.
            copy = CType(history.Clone(), System.Collections.ArrayList)
            ' Storage is oldest first. Reversing the copy gives newest first.
            copy.Reverse()
            Return copy
        End Function

        ''' <summary>Describes how many elements are in the history.</summary>
        ''' <returns>A number between 0 and the limit given on creation.</returns>
        Public Function Count() As Integer
            Return history.Count()
        End Function

    End Class
End Namespace
