' Lets a Scaling Offset property accept the text NONE as a valid price, and passes every other
' price to the inherited validation.
Imports CQG
Imports CQGAlgorithmicOrderBuilder

Public Class SB_WorkingOrders
    Inherits CQGWorkingOrders
    Protected Overrides Function ValidatePrice(ByRef aoProperty As AlgorithmicOrderProperty, ByRef formattedPrice As String, ByVal price As Double) As Boolean
        ' NONE on any other property still goes to the base check.
        If aoProperty.Name = "Scaling Offset" AndAlso formattedPrice = "NONE" Then
            Return True
        Else
            Return MyBase.ValidatePrice(aoProperty, formattedPrice, price)
        End If
    End Function
End Class
