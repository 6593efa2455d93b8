' Holds one action the player can perform: its id, category, description, mana condition, audio
' effect id and a Collection of PlayerActionParameter objects. The copy constructor works through
' Clone, which copies each parameter, so a copy never shares parameter objects with its source.
' IsComplete, HasParameterWithValue and GetParameter scan the parameter collection front to back.
' All three treat a Nothing collection as having no parameters.
Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AWEClientLibrary
    ''' Class	 : PlayerAction
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Encapsulation of a server default object.
    ''' </summary>
    ''' <remarks>
    '''   This is neither a singleton nor an abstract class.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerAction
        Private AudioId As String
        Private ActId As String
        Private ActCategory As String
        Private ActDescription As String
        ''' <summary>
        ''' Mana condition from the server. The factory leaves it 0 when the action element has no
        ''' mana attribute.
        ''' </summary>
        Private ActMana As Integer
        ''' <summary>
        ''' May be Nothing. Every member that iterates it checks for that first.
        ''' </summary>
        Private ActParameters As Collection

        ''' <summary>
        ''' Keeps the collection reference it is given, not a copy. Clone therefore passes in a
        ''' freshly built collection.
        ''' </summary>
        Public Sub New(ByVal ActionId As String, ByVal ActionCategory As String, ByVal ActionManaCondition As Integer, _
                       ByVal ActionDescription As String, ByVal ActionParameters As Collection, ByVal AudioId As String)
            ActId = ActionId
            ActCategory = ActionCategory
            ActDescription = ActionDescription
            ActParameters = ActionParameters
            ActMana = ActionManaCondition
            Me.AudioId = AudioId
        End Sub

        Public Sub New(ByVal CloneThisAction As PlayerAction)
            ' Going through Clone gives this instance its own parameter objects, which
            ' PlayerActionInstance can then fill with values.
            Dim copy As PlayerAction = CloneThisAction.Clone
            ActId = copy.ActId
            ActCategory = copy.Category
            ActDescription = copy.Description
            ActMana = copy.ManaCondition
            ' copy is a temporary clone, so taking its collection directly shares no parameter object
            ' with CloneThisAction.
            ActParameters = copy.ActParameters
            Me.AudioId = copy.AudioId
        End Sub

        Public Function Clone() As PlayerAction
            ' Stays Nothing for an action without a parameter collection, so the clone has Nothing
            ' too rather than an empty collection.
            Dim CloneParameters As Collection = Nothing
            If ActParameters IsNot Nothing Then
                CloneParameters = New Collection
                Dim Parameter As PlayerActionParameter
                For Each Parameter In ActParameters
                    ' Each parameter is cloned with its current value and added without a key, in
                    ' the same order.
                    CloneParameters.Add(Parameter.Clone)
                Next
            End If
            Return New PlayerAction(ActId, ActCategory, ActMana, ActDescription, CloneParameters, Me.AudioId)
        End Function

        Public ReadOnly Property AudioEffectId() As String
            Get
                Return AudioId
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Return ActId
            End Get
        End Property

        Public ReadOnly Property Category() As String
            Get
                Return ActCategory
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return ActDescription
            End Get
        End Property

        Public ReadOnly Property ManaCondition() As Integer
            Get
                Return ActMana
            End Get
        End Property

        Public ReadOnly Property Parameters() As Collection
            Get
                Return ActParameters
            End Get
        End Property

        Public Function IsComplete() As Boolean
            Dim complete As Boolean = True
            Dim actionparameter As PlayerActionParameter
            If Parameters IsNot Nothing Then
                For Each actionparameter In Parameters
                    ' An empty value counts as unset, so values "wo1" and "" give False. With no
                    ' parameters at all the result is True.
                    complete = complete And (actionparameter.ParamValue <> "")
                Next
            End If
            Return complete
        End Function

        Public Function HasParameterWithValue(ByVal ParamValue As String) As Boolean
            Dim ret As Boolean = False
            If (ActParameters IsNot Nothing) Then
                For Each param As PlayerActionParameter In ActParameters
                    ' Returns at the first match. Passing "" matches any parameter that has no
                    ' value yet.
                    ret = ret Or (param.ParamValue = ParamValue)
                    If (ret) Then Return ret
                Next
            End If
            Return ret
        End Function

        Public Function GetParameter(ByVal Key As String) As PlayerActionParameter
            If (ActParameters IsNot Nothing) Then
                For Each param As PlayerActionParameter In ActParameters
                    ' The first parameter with this id is returned. An unknown key gives Nothing.
                    If (param.ParamId = Key) Then Return param
                Next
            End If
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Dim text As String = "Action :" + ActId + " Descr: " + ActDescription + vbCrLf
            If ActParameters IsNot Nothing Then
                For Each Parameter As PlayerActionParameter In Me.ActParameters
                    text += Parameter.ToString + vbCrLf
                Next
            Else
                text += "Your puny action does not have parameters." + vbCrLf
            End If
            Return text
        End Function

       
    End Class
End Namespace
