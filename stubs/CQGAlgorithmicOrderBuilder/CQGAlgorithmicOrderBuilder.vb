'/ Stand-in for the host program, not the real one: the members that PNCH_AlgorithmicOrder uses. While an
'/ order executes, it hands it the trading API's events.
Imports CQG

Public Class AlgorithmicOrderParameters
    Public InstrumentName As String
    Public Price As Double
    Public Type As eOrderType
    Public StopLimitPrice As Double
    Public Quantity As Integer
    Public Side As eOrderSide
End Class

Public Class AlgorithmicOrderProperty
    Public Value As Object
End Class

Public Class CQGAlgorithmicOrder
    Public CEL As CQGCEL
    Public ReadOnly Parameters As New AlgorithmicOrderParameters
    Public ReadOnly Properties As New List(Of AlgorithmicOrderProperty)
    Public ID As Integer
    Public UENamePrefix As String = "AO"
    Private WithEvents m_Events As CQGCEL
    Private m_Final As Boolean = False

    Public Overridable Sub StartExecution()
        m_Events = CEL
        If IsSyntheticStrategyExpression(Parameters.InstrumentName) AndAlso GetStrategyDefinitionByInstrumentName(Parameters.InstrumentName) Is Nothing Then
            CEL.ResolveStrategy(Parameters.InstrumentName)
        End If
    End Sub

    Public Overridable Sub StopExecution()
        m_Events = Nothing
        m_Final = True
    End Sub

    Public Function IsFinal() As Boolean
        Return m_Final
    End Function

    Public Overridable Sub AlgorithmicOrderParametersDefined()
    End Sub

    Public Overridable Sub AlgorithmicOrderPropertiesDefined()
    End Sub

    Public Overridable Sub InstrumentSubscribed(ByVal cqg_symbol As String, ByVal cqg_instrument As CQGInstrument) Handles m_Events.InstrumentSubscribed
    End Sub

    Public Overridable Sub InstrumentChanged(ByVal cqg_instrument As CQGInstrument, ByVal cqg_quotes As CQGQuotes) Handles m_Events.InstrumentChanged
    End Sub

    Public Overridable Sub StrategyDefinitionResolved(ByVal cqg_strategy_definition As CQGStrategyDefinition) Handles m_Events.StrategyDefinitionResolved
    End Sub

    '/ Called when a request on an order is confirmed
    Public Overridable Sub OrderChanged(ByVal cqg_order As CQGOrder) Handles m_Events.OrderChanged
    End Sub

    Public Function GetInstrumentByName(ByVal name As String) As CQGInstrument
        Return If(CEL.Subscribed.ContainsKey(name), CEL.Subscribed(name), Nothing)
    End Function

    Public Function GetStrategyDefinitionByInstrumentName(ByVal name As String) As CQGStrategyDefinition
        Return If(CEL.Resolved.ContainsKey(name), CEL.Resolved(name), Nothing)
    End Function

    Public Sub CreateAndPlaceOrder(ByVal type As eOrderType, ByVal instrumentName As String, ByVal quantity As Integer, ByVal side As eOrderSide, ByVal limitPrice As Double, ByVal stopPrice As Double, ByVal name As String, ByRef order As CQGOrder, ByVal account As Object, ByVal duration As eOrderDuration)
        order = CEL.PlaceOrder(type, quantity, side, limitPrice, stopPrice)
    End Sub

    Public Sub CancelOrder(ByVal order As CQGOrder)
        CEL.CancelOrder(order)
    End Sub
End Class

Public Module modAlgorithmicOrderHelper
    '/ Two or more instruments joined by + or -
    Public Function IsSyntheticStrategyExpression(ByVal name As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(name, "\w\s*[+-]\s*\w")
    End Function

    Public Function GetAlgorithmicOrderNumberFormat() As String
        Return "000"
    End Function
End Module

Public Class AlgorithmicOrderPrice
    Private ReadOnly m_Value As Double
    Private ReadOnly m_InTicks As Boolean

    Public Sub New(ByVal value As String, ByVal inTicks As Boolean)
        m_Value = Val(value)
        m_InTicks = inTicks
    End Sub

    Public Function GetCorrectPrice(ByVal cqg_instrument As CQGInstrument, ByVal side As eOrderSide) As Double
        Return If(m_InTicks, m_Value * cqg_instrument.TickSize, m_Value)
    End Function
End Class

Public Class frmMain
    Public Shared Sub ProcessMessage(ByVal text As String, ByVal level As modConstantsAndEnums.eLogLevel, ByVal accessibility As modConstantsAndEnums.eMessageAccessibilityLevel, ByVal code As Integer)
        Console.WriteLine("{0}: {1}", level, text)
    End Sub
End Class

Public Module modConstantsAndEnums
    Public Enum eLogLevel
        llError
    End Enum

    Public Enum eMessageAccessibilityLevel
        malDebug
    End Enum
End Module
