' Only ResetItem actions do anything here: the picked item returns to its stored pose and its
' velocity is set to Nothing, the default value.
Imports Physics2DDotNet, AdvanceMath, Microsoft.DirectX, Microsoft.DirectX.Direct3D

Partial Public Class Level_Editor


#Region " Supporting Functions "

    Public Sub Action_Perform(ByRef action As Action_Structure)

        If action.ActionType = Action_Enum.ResetItem Then
            SetObjectPos(action.Item, action.Pos)
            PEngine.Velocity(Pick_GetPhysicsRef(action.Item)) = Nothing
        End If

    End Sub

#End Region

End Class
