Namespace Core
''' <summary>
''' The log: readings in the order they were recorded, with their statistics.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class DataStore

    ''' <summary>
    ''' One reading. Value is the shown number, Range its SI prefix ("m", "k", "" …) and UnitValue
    ''' the same reading in the base unit. An overload reading is +Infinity in both.
    ''' </summary>
    Friend Structure DataEntry
        Friend DateTime As Date
        Friend Value As Double
        Friend Range As String
        Friend Unit As String
        Friend UnitValue As Double
    End Structure

    Friend Sub New()
        Throw New NotImplementedException
    End Sub

    Friend Sub New(ByVal Capacity As Integer)
        Throw New NotImplementedException
    End Sub

    Default Friend ReadOnly Property Item(ByVal Index As Integer) As DataEntry
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property Items() As List(Of DataEntry)
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property Count() As Integer
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend Sub AddEntry(ByVal Frame As Devices.Device)
        Throw New NotImplementedException
    End Sub

    Friend Sub AddEntry(ByVal Entry As DataEntry)
        Throw New NotImplementedException
    End Sub

    Friend Sub Clear()
        Throw New NotImplementedException
    End Sub

    Friend ReadOnly Property Min() As Double
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property Max() As Double
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property MaxNotInf() As Double
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property Average() As Double
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property Average1Min() As Double
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property MinOccoured() As Date
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property MaxOccoured() As Date
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property ContainsSecondary() As Boolean
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend ReadOnly Property StartOffset() As Integer
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Friend Function GetRegionData(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As DataStore
        Throw New NotImplementedException
    End Function

    Friend Function GetLastData(ByVal Range As TimeSpan) As DataStore
        Throw New NotImplementedException
    End Function

    Friend Sub LoadFromXml(ByVal FileName As String)
        Throw New NotImplementedException
    End Sub

    Friend Sub SaveAsXml(ByVal FileName As String)
        Throw New NotImplementedException
    End Sub

    Friend Sub SaveAsCsv(ByVal FileName As String)
        Throw New NotImplementedException
    End Sub

    Friend Sub SaveAsTxt(ByVal FileName As String)
        Throw New NotImplementedException
    End Sub

    Friend Shared Function ValueToString(ByVal Value As Double, ByVal Range As String, ByVal Unit As String) As String
        Throw New NotImplementedException
    End Function

    Friend Shared Function UnitValueToString(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer) As String
        Throw New NotImplementedException
    End Function

    Friend Shared Function RoundUnitValue(ByVal Value As Double, ByVal Digits As Integer) As Double
        Throw New NotImplementedException
    End Function

End Class
End Namespace
