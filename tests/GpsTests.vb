Imports System.Linq

Public Class GpsTests

    ' Sentences the GPS jobs' receiver never sends: a wrong checksum drops a sentence on either
    ' port; a void RMC clears the course; empty position fields are no fix; a laser slope distance
    ' in feet is given in metres.
    <Fact>
    Public Sub SentencesTheJobsDoNotReach()
        Dim g As New NmeaGPS
        Dim lFix As New List(Of Double()), lLaser As New List(Of Double())
        AddHandler g.eNewPosition, Sub(f, s, a) lFix.Add(New Double() {f, s, a})
        AddHandler g.eNewLaser, Sub(h, v, d) lLaser.Add(New Double() {h, v, d})
        Dim dLat, dLng, dAlt, dBrg, dSpd As Double

        g.ProcessSentence("$GPGGA,120000.00,5230.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        g.ProcessSentence("$PLTIT,HV,12.31,M,45.0,D,10.0,D,12.50,M*61", True)
        Assert.Empty(lFix)
        Assert.Empty(lLaser)

        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        Assert.True(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))
        g.ProcessSentence("$GPRMC,120000.00,A,5330.000000,N,00800.000000,W,10.00,90.0,151226,,,A*79", False)
        Assert.True(g.pelritoRequestBrgSpeed(dBrg, dSpd))
        g.ProcessSentence("$GPRMC,120003.00,V,,,,,,,151226,,,N*7E", False)
        Assert.False(g.pelritoRequestBrgSpeed(dBrg, dSpd))

        g.ProcessSentence("$GPGGA,120001.00,,,,,0,00,,,M,,M,,*4A", False)
        Assert.Equal(New Double() {0, 0, 999}, lFix.Last)
        Assert.False(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))

        g.ProcessSentence("$PLTIT,HV,41.0,F,45.0,D,0.0,D,41.0,F*56", True)
        Assert.Equal(12.4968, lLaser.Single()(2), 4)
    End Sub

End Class
