' Keeps the level's motors in the Motors array, which grows by one slot per add, and nMotors holds
' the highest used index. Saved Reduced_Motors records come in two ways. AddReducedMotor creates a
' new slot from a record. AddReducedMotorToExistingMotor overwrites an existing slot's settings
' but keeps its Item and Pos. CreateReducedMotor builds such a record back from a slot. Each motor
' holds its own Actions array, with nActions as the highest used index, which Motor_AddAction and
' Motor_AddAction_ResetBody extend.
Imports Physics2DDotNet, AdvanceMath

Partial Public Class Level_Editor

    Private nMotors As Integer = -1


    ''' <summary>
    ''' Arrays are reference types, so the new motor shares P.Actions with the caller until a ReDim
    ''' Preserve in Motor_AddAction puts a new array in its place.
    ''' </summary>
    Public Function AddReducedMotor(ByVal P As Reduced_Motors) As Integer
        nMotors += 1
        ReDim Preserve Motors(nMotors)

        Motors(nMotors).Actions = P.Actions
        Motors(nMotors).nActions = P.nActions
        Motors(nMotors).Item = P.Item
        Motors(nMotors).Pos = P.Pos
        Motors(nMotors).OnReachLimit = P.OnReachLimit
        Motors(nMotors).Force = P.Force
        Motors(nMotors).Reversed = P.Reversed
        Motors(nMotors).B1 = P.B1
        Motors(nMotors).B2 = P.B2
        Motors(nMotors).MinV = P.MinV
        Motors(nMotors).MaxV = P.MaxV
        Motors(nMotors).TimeLimit = P.TimeLimit
        Motors(nMotors).DelayTime = P.DelayTime
        Motors(nMotors).Active = P.Active
        Motors(nMotors).IsExpired = False
        Return nMotors
    End Function


    ''' <summary>
    ''' index must already name an existing motor in 0 to nMotors. Item and Pos stay unchanged, so
    ''' only the behaviour settings and actions are replaced.
    ''' </summary>
    Public Sub AddReducedMotorToExistingMotor(ByVal index As Integer, ByVal P As Reduced_Motors)
        Motors(index).Actions = P.Actions
        Motors(index).nActions = P.nActions
        Motors(index).OnReachLimit = P.OnReachLimit
        Motors(index).Force = P.Force
        Motors(index).Reversed = P.Reversed
        Motors(index).B1 = P.B1
        Motors(index).B2 = P.B2
        Motors(index).MinV = P.MinV
        Motors(index).MaxV = P.MaxV
        Motors(index).TimeLimit = P.TimeLimit
        Motors(index).DelayTime = P.DelayTime
        Motors(index).Active = P.Active
        Motors(index).IsExpired = False
    End Sub

    ''' <summary>
    ''' The record copies every setting but carries no item: its Item type is set to none whatever
    ''' the motor's Item is. Actions is the motor's own array object.
    ''' </summary>
    Public Function CreateReducedMotor(ByVal index As Integer) As Reduced_Motors
        Dim p As New Reduced_Motors
        p.Pos = Motors(index).Pos
        p.Force = Motors(index).Force
        p.Active = Motors(index).Active
        p.B1 = Motors(index).B1
        p.B2 = Motors(index).B2
        p.Actions = Motors(index).Actions
        p.Item.Type = Object_Category.none
        p.OnReachLimit = Motors(index).OnReachLimit
        p.MinV = Motors(index).MinV
        p.MaxV = Motors(index).MaxV
        p.nActions = Motors(index).nActions
        p.Reversed = Motors(index).Reversed
        p.TimeLimit = Motors(index).TimeLimit
        p.DelayTime = Motors(index).DelayTime

        Return p
    End Function

    ''' <summary>
    ''' nActions is the highest index, so the array length is nActions + 1. Example: with nActions
    ''' 2, the call raises it to 3, resizes Actions to 0..3 and stores the action at 3.
    ''' </summary>
    Public Sub Motor_AddAction(ByVal index As Integer, ByVal Action As Action_Structure)
        If index < 0 Or index > nMotors Then
            Throw New Exception("Index out of Range")
        End If
        Motors(index).nActions += 1
        ReDim Preserve Motors(index).Actions(Motors(index).nActions)
        Motors(index).Actions(Motors(index).nActions) = Action
    End Sub

    ''' <summary>
    ''' Works as a toggle for one item. If an action already targets the same item (equal type,
    ''' category ref and item ref, whatever its action type), that action's item type is set to none
    ''' and nothing is added. Otherwise a ResetItem action is appended.
    ''' </summary>
    Public Sub Motor_AddAction_ResetBody(ByVal index As Integer, ByVal pick As Pick_Structure)
        If index < 0 Or index > nMotors Then
            Throw New Exception("Index out of Range")
        End If

        'Check if this action already exists
        Dim i As Integer
        ' With nActions at -1 the loop does not run and the action is appended. Example: the first
        ' call appends. A second call for the same pick sets that entry's type to none and leaves
        ' the count alone. A third call finds no match, since that type is now none, and appends
        ' again.
        For i = 0 To Motors(index).nActions
            If Motors(index).Actions(i).Item.Type = pick.Type And _
            Motors(index).Actions(i).Item.CategoryRef = pick.CategoryRef And _
            Motors(index).Actions(i).Item.ItemRef = pick.ItemRef Then
                Motors(index).Actions(i).Item.Type = Object_Category.none
                Exit Sub
            End If
        Next i

        Motors(index).nActions += 1
        ReDim Preserve Motors(index).Actions(Motors(index).nActions)
        Motors(index).Actions(Motors(index).nActions).Item = pick
        Motors(index).Actions(Motors(index).nActions).ActionType = Action_Enum.ResetItem
        ' The pose is captured when the action is added; Action_Perform later moves the item back
        ' to it.
        Motors(index).Actions(Motors(index).nActions).Pos.Linear = GetPos(pick)
        Motors(index).Actions(Motors(index).nActions).Pos.Angular = Angle(pick)
    End Sub

    ''' <summary>
    ''' Every property below checks index against 0 to nMotors and throws a plain Exception with the
    ''' message "Index out of Range" outside it.
    ''' </summary>
    Public Property Motor_Item(ByVal index As Integer) As Pick_Structure
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).Item
        End Get
        Set(ByVal value As Pick_Structure)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).Item = value
        End Set
    End Property

    Public Property Motor_OnReachLimit(ByVal index As Integer) As Motor_Enum
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).OnReachLimit
        End Get
        Set(ByVal value As Motor_Enum)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).OnReachLimit = value
        End Set
    End Property

    Public Property Motor_B1(ByVal index As Integer) As Physics2DDotNet.ALVector2D
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).B1
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).B1 = value
        End Set
    End Property

    Public Property Motor_B2(ByVal index As Integer) As Physics2DDotNet.ALVector2D
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).B2
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).B2 = value
        End Set
    End Property

    Public Property Motor_MaxV(ByVal index As Integer) As Physics2DDotNet.ALVector2D
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).MaxV
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).MaxV = value
        End Set
    End Property

    Public Property Motor_MinV(ByVal index As Integer) As Physics2DDotNet.ALVector2D
        Get
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Return Motors(index).MinV
        End Get
        Set(ByVal value As Physics2DDotNet.ALVector2D)
            If index < 0 Or index > nMotors Then
                Throw New Exception("Index out of Range")
            End If
            Motors(index).MinV = value
        End Set
    End Property

End Class
