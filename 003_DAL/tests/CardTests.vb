Imports Card = DAL.Models.PatientStripeSettings.CardDetails

Public Class CardTests

    ''' <summary>
    ''' Builds a Stripe card expiring in the month monthsFromNow away from today.
    ''' </summary>
    Private Shared Function StripeCard(monthsFromNow As Integer, Optional id As String = "c") As Card
        Dim d = Date.Today.AddMonths(monthsFromNow)
        Return New Card With {.Id = id, .ExpYear = d.Year, .ExpMonth = d.Month}
    End Function

    <Theory>
    <InlineData(0, False)>
    <InlineData(-2, True)>
    Public Sub CardsStayValidThroughTheirExpiryMonth(monthsFromNow As Integer, expired As Boolean)
        Dim d = Date.Today.AddMonths(monthsFromNow)
        ' The expected expiry is the first day of the month after the expiry month, so a card
        ' stays valid throughout its month: 0 months ahead is not expired, 2 months back is.
        Dim nextMonth = New Date(d.Year, d.Month, 1).AddMonths(1)
        Dim stripe = StripeCard(monthsFromNow)
        Assert.Equal(nextMonth, stripe.ExpiryDate())
        Assert.Equal(expired, stripe.IsExpired())
        ' eWay years are accepted as four digits or as two, d.Year - 2000, and both give the same
        ' expiry date.
        For Each y In {d.Year, d.Year - 2000}
            Dim eway As New PatientEwaySettings With {.ExpiryYear = y, .ExpiryMonth = d.Month}
            Assert.Equal(nextMonth, eway.ExpiryDate())
            Assert.Equal(expired, eway.IsExpired())
        Next
    End Sub

    <Fact>
    Public Sub CardsWithoutExpiryAreExpired()
        ' Without a month, or without a year, a card counts as expired; a missing month gives
        ' Date.MinValue, and month 13 makes ExpiryDate throw.
        Assert.Equal(Date.MinValue, New Card With {.ExpYear = 2030}.ExpiryDate())
        Assert.True(New Card With {.ExpMonth = 3}.IsExpired())
        Assert.True(New PatientEwaySettings With {.ExpiryYear = 2030}.IsExpired())
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Card With {.ExpYear = 2030, .ExpMonth = 13}.ExpiryDate())
        ' Stripe shows the full year, and eWay shows the two digits it stores.
        Assert.Equal("03/2027", New Card With {.ExpYear = 2027, .ExpMonth = 3}.ExpiryDateString())
        Assert.Equal("03/27", New PatientEwaySettings With {.ExpiryYear = 27, .ExpiryMonth = 3}.ExpiryDateString())
    End Sub

    <Fact>
    Public Sub NewerCardsSortFirstAndIdsDecideEquality()
        Dim cards = New List(Of Card) From {StripeCard(2, "b"), New Card With {.Id = "none"}, StripeCard(30, "a")}
        cards.Sort()
        ' Sorting puts the later expiry first and a card with no expiry last; CompareTo looks only
        ' at expiry, while Equals and GetHashCode look only at Id.
        Assert.Equal({"a", "b", "none"}, cards.Select(Function(c) c.Id))
        Assert.Equal(0, StripeCard(2, "x").CompareTo(StripeCard(2, "y")))
        ' Assert.Equal would use CompareTo here, so Equals is called directly.
        Assert.True(StripeCard(1, "a").Equals(StripeCard(5, "a")))
        Assert.Equal(StripeCard(1, "a").GetHashCode(), StripeCard(5, "a").GetHashCode())
        Assert.False(StripeCard(1, "a").Equals(StripeCard(1, "b")))
    End Sub

End Class
