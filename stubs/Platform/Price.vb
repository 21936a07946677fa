' Stand-in for the maker's price type: a decimal price with the arithmetic and formatting that the
' library uses, valued and shown through a market's conversion.
Namespace T4

    Public Structure Price

        ''' <summary> What a market tells about its prices: the cash value of one whole price unit and the decimals shown. </summary>
        Public Interface IMarketConversion
            ReadOnly Property PointValue As Decimal
            ReadOnly Property PriceDecimals As Integer
        End Interface

        Public Value As Decimal

        Public Sub New(ByVal pdecValue As Decimal)
            Value = pdecValue
        End Sub

        Public Shared Operator -(ByVal poPrice As Price, ByVal pdecValue As Decimal) As Price
            Return New Price(poPrice.Value - pdecValue)
        End Operator

        Public Shared Operator *(ByVal poPrice As Price, ByVal plQuantity As Long) As Price
            Return New Price(poPrice.Value * plQuantity)
        End Operator

        ''' <summary> Price units (already multiplied by a quantity) as cash in the market's currency. </summary>
        Public Function ToCash(ByVal poConversion As IMarketConversion) As Decimal
            Return Value * poConversion.PointValue
        End Function

        Public Shared Function ToDisplay(ByVal poConversion As IMarketConversion, ByVal poPrice As Price) As String
            Return poPrice.Value.ToString("F" & poConversion.PriceDecimals, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FromDecimalN(ByVal pdecValue As Decimal?) As Price?
            If pdecValue.HasValue Then Return New Price(pdecValue.Value)
            Return Nothing
        End Function

    End Structure

End Namespace
