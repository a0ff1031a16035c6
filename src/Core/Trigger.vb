Namespace Core
''' <summary>
''' When a trigger fires, measured against its UnitValue.
''' </summary>
Friend Enum TriggerCondition
    ''' <summary>Every reading at or above the value.</summary>
    SameOrHigherAlways
    ''' <summary>A reading at or above the value after one below it.</summary>
    SameOrHigherRising
    ''' <summary>Every reading below the value.</summary>
    LowerAlways
    ''' <summary>A reading below the value after one at or above it.</summary>
    LowerFalling
End Enum

''' <summary>
''' A threshold in the base unit and the condition on which it fires.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class Trigger

    Friend UnitValue As Double
    Friend Condition As TriggerCondition

    ''' <summary>
    ''' Whether the step from the previous reading to the new one fires the trigger.
    ''' </summary>
    Friend Function Check(ByVal LastValue As Double, ByVal NewValue As Double) As Boolean
        Select Case Condition
            Case TriggerCondition.SameOrHigherAlways : Return NewValue >= UnitValue
            Case TriggerCondition.SameOrHigherRising : Return LastValue < UnitValue AndAlso NewValue >= UnitValue
            Case TriggerCondition.LowerAlways : Return NewValue < UnitValue
            Case TriggerCondition.LowerFalling : Return LastValue >= UnitValue AndAlso NewValue < UnitValue
            Case Else : Return False
        End Select
    End Function

End Class
End Namespace
