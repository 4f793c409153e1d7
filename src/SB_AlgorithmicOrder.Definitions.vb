Imports CQGAlgorithmicOrderBuilder

Partial Public Class SB_AlgorithmicOrder
    Protected Friend Structure TargetLeg
        Public Enum eTargetOrderTypes
            ''' <summary>
            ''' totLimit takes its value from otLimit, so a cast of it to eOrderType gives a limit
            ''' order.
            ''' </summary>
            totLimit = CQG.eOrderType.otLimit
        End Enum

        Public OrderType As eTargetOrderTypes
        Public Price As AlgorithmicOrderPrice
        Public Quantity As AlgorithmicOrderContractsCount
        ' What is left of the tier's quantity to hand to leg orders.
        Public RemainingQuantity As UInteger
    End Structure

    ' Each value is the property's position in SB_AlgorithmicOrder.xml.
    Private Enum eCustomOrderProperties
        ''' <summary>
        ''' Under these positions, Properties(1) is Scaling Offset and Properties(2) is Stop Loss,
        ''' which is how HostTests reaches them.
        ''' </summary>
        copLiquidateOnCancel
        copScalingOffset
        copStopLoss
        copTargetOrder1
        copTierQuantity1
        copTargetOrder2
        copTierQuantity2
        copTargetOrder3
        copTierQuantity3
    End Enum

    Private Const NO_SCALING_OFFSET As String = "NONE"
    ''' <summary>
    ''' With a tier number appended, these two prefixes give the enum names copTargetOrder1 to 3 and
    ''' copTierQuantity1 to 3.
    ''' </summary>
    Private Const COP_TARGET_ORDER As String = "copTargetOrder"
    Private Const COP_TIER_QUANTITY As String = "copTierQuantity"

    Private Const LEG_NAME_TAG As String = "LegName"
    Private Const LEG_NAME_MAIN As String = "Main"
    Private Const LEG_NAME_PROFIT As String = "Profit"
    Private Const LEG_NAME_LOSS As String = "Loss"
    Private Const MAIN_ORDER_GUID_TAG As String = "MainOrderGUID"
    Private Const TIER_NO As String = "TierNo"
    Private Const CHUNK_NUM_TAG As String = "ChunkNum"

    Private Const EPSILON As Double = 0.000001
End Class
