Imports System.Globalization
Imports System.Threading
Imports [lib].net
Imports Xunit

Namespace LibTests

    ''' <summary>
    ''' The number rules the settings XML and the forms rest on: numbers are written and read
    ''' with the invariant culture whatever the user's, with a fixed count of decimals.
    ''' </summary>
    Public Class ParseFormatTests

        Private Shared Sub WithCulture(ByVal ivName As String, ByVal ivAction As Action)
            Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = New CultureInfo(ivName)
            Try
                ivAction()
            Finally
                Thread.CurrentThread.CurrentCulture = saved
            End Try
        End Sub

        <Fact>
        Public Sub Numbers_ReadInvariantFirst_AndFailuresKeepTheValue()
            WithCulture("it-IT",
                Sub()
                    Dim v As Double = 9
                    Assert.True(lib_Parse.DoubleTryParse("1.5", v))
                    Assert.Equal(1.5, v)
                    ' The user's own decimal comma is read too.
                    Assert.True(lib_Parse.DoubleTryParse("2,25", v))
                    Assert.Equal(2.25, v)
                    Assert.False(lib_Parse.DoubleTryParse("abc", v))
                    Assert.False(lib_Parse.DoubleTryParse("NaN", v))
                    Assert.Equal(2.25, v)

                    Dim g As Guid = Guid.Empty
                    Assert.False(lib_Parse.GuidTryParse("not a guid", g))
                    Dim b As Boolean
                    Assert.True(lib_Parse.BooleanTryParse(" True ", b) AndAlso b)
                End Sub)
        End Sub

        <Fact>
        Public Sub FormatNumber_FixedDecimals_InvariantWhenEnglish()
            WithCulture("it-IT",
                Sub()
                    Assert.Equal("7.00", lib_Utils.FormatNumber(7, 2, False, True))
                    Assert.Equal("7,00", lib_Utils.FormatNumber(7, 2, False, False))
                    Assert.Equal("2.3", lib_Utils.FormatNumber(2.25, 1, False, True))
                    Assert.Equal("0.00", lib_Utils.FormatNumber(-0.001, 2, False, True))
                    Assert.Equal("12,345.6", lib_Utils.FormatNumber(12345.6, 1, True, True))
                    Assert.Equal("", lib_Utils.FormatNumber(Double.NaN, 2, False, True))
                End Sub)
            ' The decimals shown for a tolerance.
            Assert.Equal(2, lib_Math.DoubleResolution(0.01))
            Assert.Equal(3, lib_Math.DoubleResolution(0.025))
            Assert.Equal(0, lib_Math.DoubleResolution(1))
        End Sub

        <Fact>
        Public Sub Steps_SpreadOverTheRange_WithBothEnds()
            Assert.Equal({-10.0, -5.0, 0.0, 5.0, 10.0}, lib_Math.GetSteps(-10, 10, 1, 5))
            Assert.Equal({-2.0, 0.0, 2.0}, lib_Math.GetSteps(-2, 2, 2, 5))
            Assert.Equal(-1.0, lib_Math.MiddleRange(-10, 10, 3))
        End Sub

    End Class

End Namespace
