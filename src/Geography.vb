''' <summary>
''' All angle inputs and outputs are in radians unless a routine converts from or to degrees itself.
''' </summary>
Module Geography

#Region "Constants"

  Friend Const TWO_PI As Double = 2 * Math.PI

  Friend Const DEG2RAD As Double = Math.PI / 180                 'Degree to radian
  Friend Const RAD2DEG As Double = 1 / DEG2RAD                   'Radian to degree

  Friend Const FT2M As Double = 0.304801                         'Feet to meters
  Friend Const M2FT As Double = 3.28083                          'Meters to feet

  Friend Const DEG2M As Double = 111130.55555555556              'Degree to meters; earth's circumference/360
  Friend Const DEG2M_Lat As Double = 111130.55555555556          '= 111130.55555555556; accurate for latitude
  Friend Const DEG2M_Lon As Double = 111319.44444444444          '= 111319.44444444444; accurate for longitude
  Friend Const M2DEG As Double = 1 / DEG2M                       'Meters to degrees

  Friend Const RAD2M As Double = 6367311.808277457               'Radians to meters
  Friend Const RAD2M_Lat As Double = 6367311.808277457           'Accurate for latitude, earth is spherious
  Friend Const RAD2M_Lon As Double = 6378134.344407706           'Accurate for longitude, earth is spherious
  Friend Const M2RAD As Double = 1 / RAD2M                       'Meters to radians

  Friend Const DEG2FT As Double = DEG2M * M2FT                   'Degrees to feet
  Friend Const FT2DEG As Double = 1 / DEG2FT                     'Feet to degrees
  Friend Const RAD2FT As Double = RAD2M * M2FT                   'Radians to feet
  Friend Const FT2RAD As Double = 1 / RAD2FT                     'Feet to radians

  Friend Const DEG2NM As Double = 6667833.333333334              'Degree to nautical miles
  Friend Const NM2DEG As Double = 1 / DEG2NM                     'Nautical miles to degree

  Friend Const NM2M As Double = 1852.175925925926                'Nautical miles to meters
  Friend Const M2NM As Double = 1 / NM2M                         'Meters to nautical miles
  Friend Const NM2FT As Double = NM2M * M2FT                     'Nautical miles to feet
  Friend Const FT2NM As Double = 1 / NM2FT                       'Feet to nautical miles
  Friend Const RAD2NM As Double = 3437.746770784939              'Radians to nautical miles
  Friend Const NM2RAD As Double = 1 / RAD2NM                     'Nautical miles to radians

  Friend Const NM2LAT As Double = 1 / 60                         'Nautical miles to latitude

  Private Const KLAT As Double = 3.3527612686157227E-07          'Constants for a World this size
  Private Const KLON As Double = 4.470348358154297E-07           'Constants for a World this size

#End Region

#Region "Subroutines"

  ''' <summary>
  ''' Inputs are radians because Math.Sin is applied to them directly. nDistance comes back as a
  ''' central angle in radians. nHeading is in radians, clockwise from north, in [0, 2π]. When
  ''' bHeading is False and the points differ, nHeading keeps its incoming value.
  ''' </summary>
  Public Sub GreatCircle(ByVal Lat_Orig As Double, ByVal Lon_Orig As Double, ByVal Lat_Dest As Double, ByVal Lon_Dest As Double, ByRef nDistance As Double, _
                    ByRef nHeading As Double, ByVal bHeading As Boolean)

    Dim nDelta As Double
    Dim kc As Double
    Dim d1 As Double
    Dim c1 As Double
    Dim d2 As Double
    Dim c2 As Double

    nDelta = Lon_Dest - Lon_Orig
    d1 = Math.Sin(Lat_Orig)
    d2 = Math.Sin(Lat_Dest)
    c1 = Math.Cos(Lat_Orig)
    c2 = Math.Cos(Lat_Dest)
    ' Rounding can push kc slightly outside [-1, 1], where Math.Acos returns NaN, so it is clamped
    ' first.
    kc = d1 * d2 + c1 * c2 * Math.Cos(-nDelta)
    If kc > 1.0# Then
      kc = 1.0#
    ElseIf kc < -1.0# Then
      kc = -1.0#
    End If

    'Distance (radians) between 2 points
    nDistance = Math.Acos(kc)

    'Heading at Origin (rad.)
    If nDistance > 0.0# Then
      'Calculate heading only if bHeading is true
      If bHeading = True Then
        ' At a pole c1 is near zero and the heading formula would divide by it. From the north
        ' pole every direction is south (π). From the south pole north is returned as 2π, not 0.
        If c1 < 0.00001 Then
          If Lat_Orig > 0.0# Then : nHeading = Math.PI : Else : nHeading = TWO_PI : End If
        Else
          kc = (d2 - (d1 * Math.Cos(nDistance))) / (Math.Sin(nDistance) * c1)
          If kc > 1.0# Then
            kc = 1.0#
          ElseIf kc < -1.0# Then
            kc = -1.0#
          End If
          nHeading = Math.Acos(kc)
          ' A destination to the west (Sin(-nDelta) >= 0) mirrors the heading into the western
          ' half, so 90° east and 270° west are told apart.
          If Math.Sin(-nDelta) >= 0.0# Then : nHeading = TWO_PI - nHeading : End If
        End If
      End If
    Else
      nHeading = 0.0#
    End If

    Exit Sub

  End Sub

  Friend Function CoarseDistance_Deg2M(ByVal nLat1 As Double, ByVal nLon1 As Double, ByVal nLat2 As Double, ByVal nLon2 As Double) As Double

    Dim fLat, fLon As Double

    fLat = (nLat2 - nLat1) * DEG2M
    fLon = (nLon2 - nLon1) * DEG2M * Math.Cos((nLat1 + nLat2) / 2 * DEG2RAD)
    CoarseDistance_Deg2M = Math.Sqrt(fLat * fLat + fLon * fLon)

    Exit Function

  End Function

  Friend Function CoarseDistance(ByVal nLat1 As Double, ByVal nLon1 As Double, ByVal nLat2 As Double, ByVal nLon2 As Double) As Double

    Dim fLat, fLon As Double

    ' Flat-earth estimate in nautical miles from radian inputs. Example: 1/60° of latitude is
    ' 2.909E-4 rad, times 3437.7 gives about 1 nm.
    fLat = (nLat2 - nLat1) * RAD2NM
    ' A longitude difference shrinks by the cosine of the mean latitude.
    fLon = (nLon2 - nLon1) * RAD2NM * Math.Cos((nLat1 + nLat2) / 2)
    CoarseDistance = Math.Sqrt(fLat * fLat + fLon * fLon)

    Exit Function

  End Function

  Friend Sub CalcDistAndHeading(ByVal nLat_Orig As Double, ByVal nLon_Orig As Double, ByVal nLat_Dest As Double, ByVal nLon_Dest As Double, _
                    ByRef nDist As Double, ByRef nHdg As Double, ByVal bMakePos As Boolean)
    '-------------------------------------------------------------------------------
    'Purpose: Calculate distance and heading between two positions
    'In: nLat_Orig, nLon_Orig = latitude and longitude of origin, degree
    '    nLat_Dest, nLon_Dest = latitude and longitude of destination, degree
    '    bMakePos = Make only positive headings
    'Out: nDist = Distance from origin to destination, m
    '     nHdg = Heading from origin to destination, degree
    '-------------------------------------------------------------------------------
    Dim nDelta As Double
    Dim kc As Double
    Dim d1 As Double
    Dim c1 As Double
    Dim d2 As Double
    Dim c2 As Double
    Dim dstanz As Double
    Dim course As Double
    Dim fLat, fLon As Double

    'Degree to radian
    nLat_Orig = nLat_Orig * DEG2RAD
    nLon_Orig = nLon_Orig * DEG2RAD
    nLat_Dest = nLat_Dest * DEG2RAD
    nLon_Dest = nLon_Dest * DEG2RAD

    nDelta = nLon_Dest - nLon_Orig
    c1 = Math.Cos(nLat_Orig)
    ' Both sides are in radians, so the spherical form is used once either separation exceeds 1/60
    ' rad, about 0.95°.
    If Math.Abs(nLat_Orig - nLat_Dest) > NM2LAT OrElse Math.Abs(nDelta) * c1 > NM2LAT Then
      'Use polar coordinate form for larger distances
      d1 = Math.Sin(nLat_Orig)
      d2 = Math.Sin(nLat_Dest)
      c2 = Math.Cos(nLat_Dest)
      kc = d1 * d2 + c1 * c2 * Math.Cos(-nDelta)
      If kc > 1.0# Then
        kc = 1.0#
      ElseIf kc < -1.0# Then
        kc = -1.0#
      End If

      'Distance (radians) between 2 points
      dstanz = Math.Acos(kc)

      'Heading at Origin (rad.)
      If dstanz > 0.0# Then
        If c1 < 0.00001 Then
          If nLat_Orig > 0.0# Then : course = Math.PI : Else : course = TWO_PI : End If
        Else
          kc = (d2 - (d1 * Math.Cos(dstanz))) / (Math.Sin(dstanz) * c1)
          If kc > 1.0# Then
            kc = 1.0#
          ElseIf kc < -1.0# Then
            kc = -1.0#
          End If
          course = Math.Acos(kc)
          If Math.Sin(-nDelta) >= 0.0# Then : course = TWO_PI - course : End If
        End If
      Else
        course = 0.0#
      End If


    Else
      'Calculate distance and heading otherwise; this is faster
      fLat = nLat_Dest - nLat_Orig
      ' Flat approximation: the longitude span is scaled by the cosine of the mean latitude before
      ' the Pythagoras step.
      fLon = nDelta * Math.Cos((nLat_Orig + nLat_Dest) / 2)
      dstanz = Math.Sqrt(fLat * fLat + fLon * fLon)
      If fLat <> 0.0# Then
        'Avoid division by zero
        course = Math.Atan(fLon / fLat)
        ' Math.Atan only spans (-π/2, π/2). Adding π for a southward fLat gives this branch a
        ' course in (-π/2, 3π/2).
        If fLat < 0.0# Then : course = course + Math.PI : End If
      Else
        'Shortcut to heading
        If fLon >= 0.0# Then
          course = Math.PI / 2
        Else
          course = -Math.PI / 2
        End If
      End If
    End If

    nDist = dstanz * RAD2M
    ' With bMakePos the result is in [0, 2π). Otherwise it is folded into (-π, π]. Example: 270°
    ' becomes -90°.
    If bMakePos Then
      If course < 0.0# Then
        course += TWO_PI
      End If
    ElseIf course > Math.PI Then
      course -= TWO_PI
    End If

    nHdg = course * RAD2DEG

  End Sub

  Friend Sub PositionFromDistAndHeading(ByVal nLat_Orig As Double, ByVal nLon_Orig As Double, ByVal nDistance As Double, ByVal nHeading As Double, _
                              ByRef nLat_Dest As Double, ByRef nLon_Dest As Double)
    '-------------------------------------------------------------------------------
    'Purpose: Calculate a position given distance and heading from a known position
    'In: nLat_Orig, nLon_Orig = latitude and longitude of origin, degree
    '    nDistance = Distance to destination, m
    '    nHeading = Heading to destination, degree
    'Out: nLat_Dest, nLon_Dest = latitude and longitude of destination, degree
    '-------------------------------------------------------------------------------
    Dim s0, c0 As Double
    Dim kc As Double
    Dim s1, c1 As Double

    nLat_Orig = nLat_Orig * DEG2RAD
    nLon_Orig = nLon_Orig * DEG2RAD
    nHeading = nHeading * DEG2RAD         'Convert degree to radian
    nDistance = nDistance * M2RAD         'Convert m to rad

    ' The short branch uses the flat approximation and leaves the longitude unwrapped.
    If nDistance <= 1.5705214855349278E-05 Then
      nLat_Dest = nLat_Orig + nDistance * Math.Cos(nHeading)
      kc = Math.Cos((nLat_Orig + nLat_Dest) / 2)
      ' Cosine of the mean latitude is zero only at a pole, where the longitude division cannot be
      ' done.
      If kc <> 0.0# Then
        nLon_Dest = nLon_Orig + nDistance * Math.Sin(nHeading) / Math.Cos((nLat_Orig + nLat_Dest) / 2)
      Else
        nLon_Dest = RAD2DEG
      End If
    Else
      'Use polar coordinate form for distances greater than about 100 m
      s0 = Math.Sin(nLat_Orig)
      c0 = Math.Cos(nLat_Orig)
      s1 = Math.Sin(nDistance)
      c1 = Math.Cos(nDistance)
      kc = s0 * c1 + c0 * s1 * Math.Cos(nHeading)
      If kc > 1.0# Then
        kc = 1.0#
      ElseIf kc < -1.0# Then
        kc = -1.0#
      End If

      ' Asin keeps the latitude in [-π/2, π/2].
      nLat_Dest = Math.Asin(kc)
      kc = Math.Atan2(Math.Sin(nHeading) * s1 * c0, c1 - s0 * Math.Sin(nLat_Dest))
      ' Wraps the longitude into [-π, π]. Example: origin 170° plus 20° gives 190°. Adding 180°
      ' gives 370°, IEEERemainder leaves 10°, and subtracting 180° gives -170°.
      nLon_Dest = Math.IEEERemainder(nLon_Orig + kc + Math.PI, TWO_PI) - Math.PI
      If nLon_Dest > Math.PI Then
        nLon_Dest -= TWO_PI
      ElseIf nLon_Dest < -Math.PI Then
        nLon_Dest += TWO_PI
      End If

    End If

    nLat_Dest = nLat_Dest * RAD2DEG
    nLon_Dest = nLon_Dest * RAD2DEG

    Exit Sub

  End Sub

#End Region

#Region "Functions"

  Friend Function DDMMmmToRadians(ByVal sPos As String) As Double
    '-------------------------------------------------------------------------------
    'Purpose: Convert position in DD*mm'ss.sss" format to radians
    'In: sPos = Position to be converted, like N41*24'30" or W092.490230
    'Out: Position in radians
    '-------------------------------------------------------------------------------
    Dim nPos As Double
    Dim nAppos As Integer

    nPos = 0
    If Not sPos Is Nothing Then
      sPos = sPos.Trim
      If sPos.Length >= 3 Then
        ' The first character is always dropped as the hemisphere letter. Val stops at the first
        ' non-numeric character, so "N41*24'30" yields 41 here.
        nPos = Val(sPos.Substring(1))
        nAppos = sPos.IndexOf("*")
        If nAppos >= 0 Then
          ' The trailing space keeps Substring valid when '*' is the last character.
          nPos += Val((sPos & " ").Substring(nAppos + 1)) / 60
          nAppos = sPos.IndexOf("'")
          If nAppos >= 0 Then
            ' Example: N41*24'30" gives 41 + 24/60 + 30/3600 = 41.408333°.
            nPos += Val((sPos & " ").Substring(nAppos + 1)) / 3600
          End If
        End If
        ' Only uppercase S and W make the value negative. Strings shorter than 3 characters give
        ' 0.
        If sPos(0) = "S" Or sPos(0) = "W" Then : nPos = -nPos : End If
      End If
    End If

    Return nPos * DEG2RAD

  End Function

  Friend Function RadiansToDDMMmm(ByVal nPos As Double, ByVal bLat As Boolean) As String
    '-------------------------------------------------------------------------------
    'Purpose: Convert position in radians to DD* mm.mmmmm' format
    'In: nPos = Position to be converted, in radians
    '    bLat = Convert latitude
    'Out: Position in DD* mm.mmmmm' format
    '-------------------------------------------------------------------------------
    Dim nDeg As Double
    Dim sPos As String

    If bLat Then
      If nPos < 0.0# Then : sPos = "S" : Else : sPos = "N" : End If
    ElseIf nPos < 0.0# Then
      sPos = "W"
    Else
      sPos = "E"
    End If
    nPos = Math.Abs(nPos * RAD2DEG)
    nDeg = Int(nPos)
    ' Example: 41.5° latitude gives "N41* 30.00000'".
    Return sPos & Format(nDeg, "#00") & "* " & Format((nPos - nDeg) * 60, "00.00000") & "'"

  End Function

  Friend Function PosToTToolsFormat(ByVal sPos As String) As String

    ' Without a '*', the first space becomes '*' and a minute mark is appended. Example: "N41
    ' 24.5" becomes "N41*24.5'".
    If sPos.IndexOf("*") = -1 Then
      Dim Pos As Integer = (sPos & " ").IndexOf(" ")
      sPos = sPos.Substring(0, Pos) & "*" & (sPos & " ").Substring(Pos + 1) & Chr(39)
    End If
    ' Val reads only '.' as a decimal point, so commas are turned into dots.
    Return sPos.Replace(",", ".")
  End Function

  Friend Function FormatPos(ByVal nPos As Double, ByVal sUnits As String, ByVal bLat As Boolean) As String
    '-------------------------------------------------------------------------------
    'Purpose: Format position for display
    'In: nPos = Position to be formatted
    '    sUnits = Angle format, D = Decimals, R = Radians, DM = Decimals minutes, DMS = Degs, Mins, Secs
    '    bLat = Is latitude
    'Out: Formatted position string
    '-------------------------------------------------------------------------------
    Dim sPos As String
    Dim nTemp As Double

    If sUnits.Equals("D") Then
      'Decimal degrees
      sPos = Format(nPos, "0.00000000")
    ElseIf sUnits.Equals("R") Then
      'Radians
      sPos = Format(nPos * DEG2RAD, "0.00000000")
    Else
      If nPos < 0.0# Then
        nPos = -nPos
        If bLat Then : sPos = "S" : Else : sPos = "W" : End If
      ElseIf bLat Then
        sPos = "N"
      Else
        sPos = "E"
      End If
      sPos &= Math.Floor(nPos).ToString
      ' Example: -41.5125 as latitude in DMS gives "S41 30 45.0000", because 0.5125 × 60 = 30.75
      ' and 0.75 × 60 = 45.
      nTemp = (nPos - Math.Floor(nPos)) * 60
      If sUnits.Equals("DM") Then
        'Degrees and decimal minutes
        sPos &= " " & Format(nTemp, "00.000000")
      Else
        'Deg., min., sec.
        sPos &= " " & Format(Math.Floor(nTemp), "00") & " " & Format((nTemp - Math.Floor(nTemp)) * 60, "00.0000")
      End If
    End If

    Return sPos

  End Function

  Friend Function GetNumericPos(ByVal sPos As String, ByVal bRadians As Boolean) As Double
    '-------------------------------------------------------------------------------
    'Purpose: Convert sexagesimal position to numeric, reverse of FormatPos()
    'In: sPos = Position as string in format N52 21 43.21
    '    bRadians = sPos holds radians, returned in decimal degrees
    'Out: Position in number format, either in decimals or radians
    '-------------------------------------------------------------------------------
    Dim nPos As Double
    Dim nLen As Integer
    Dim i As Integer
    Dim bNeg As Boolean

    nPos = 0
    bNeg = sPos.StartsWith("-") Or sPos.StartsWith("S", StringComparison.OrdinalIgnoreCase) Or sPos.StartsWith("W", StringComparison.OrdinalIgnoreCase)
    ' Drops a leading sign or S/W. It also drops any other first character that keeps the string
    ' from being numeric, such as N or E. A plain number is kept whole.
    If bNeg Or (Not IsNumeric(sPos)) Then : sPos = (sPos & " ").Substring(1) : End If
    'Get rid of N,S,W,E prefix
    If bRadians Then
      'Convert to decimal degrees first
      nPos = Val(sPos) * RAD2DEG
    Else
      nLen = Len(sPos)
      ' Walks space-separated parts from the right, so each part is divided by 60 before the next
      ' one is added. Example: "N52 21 43.2" gives 43.2, then 21.72, then 52.362.
      For i = nLen - 1 To 0 Step -1
        If (sPos(i) = " ") Or (i = 0) Then
          'Seconds or minutes separator or last part
          nPos = nPos / 60 + Val(sPos.Substring(i, nLen - i))
          nLen = i
        End If
      Next
    End If
    If bNeg Then : nPos = -nPos : End If
    Return nPos
  End Function

  Friend Function FormatPosForFile(ByVal nPos As Double, ByVal bLat As Boolean) As String
    '-------------------------------------------------------------------------------
    'Purpose: Format position for use in s filename.env file
    'In: nPos = Position (e.g. -80.500000)
    'Out: N38* 30.00000'
    '-------------------------------------------------------------------------------
    Dim sPos As String
    Dim nDeg As Double

    sPos = GetPosPrefix(nPos, bLat)
    nPos = Math.Abs(nPos)
    nDeg = Int(nPos)
    Return sPos & Format(nDeg, "#00") & "* " & Format((nPos - nDeg) * 60, "00.00000") & "'"

  End Function

  Friend Function GetPosPrefix(ByRef nPos As Double, ByVal bLat As Boolean) As String
    '-------------------------------------------------------------------------------
    'Purpose: Get cardinal direction for position
    'In/Out: nPos = Position (e.g. -80.500000) or positive
    'Out: S
    '-------------------------------------------------------------------------------
    If bLat Then
      If nPos < 0.0# Then : Return "S" : Else : Return "N" : End If
    ElseIf nPos < 0.0# Then
      Return "W"
    Else
      Return "E"
    End If

  End Function

  Friend Function IsValidPositionInput(ByVal sInput As String, ByVal bPos As Boolean) As Boolean
    '-------------------------------------------------------------------------------
    'Purpose: Check for digit or radial input or sign
    'In: sInput = Input to be checked
    '    bPos = Include radial input (NSEW)
    'Out: True if valid
    '----------------------------------------------------------------------------- 

    If (sInput = "") OrElse _
       (("+-0123456789".IndexOf(sInput(0)) >= 0) Or (bPos And "NSEW".IndexOf(UCase(sInput(0))) >= 0)) Then
      Return True
    Else
      MsgBox("Invalid input", MsgBoxStyle.Critical)
      Return False
    End If

  End Function

  Friend Function EvaluatePos(ByVal sPos As String, ByRef nPosSave As Double, ByVal nMax As Integer, _
                              ByVal sLead As String, ByVal bRadians As Boolean) As Boolean
    '-------------------------------------------------------------------------------
    'Purpose: Evaluate longitude or latitude positions, e.g. N51:45:12, S45/30, E7*45'12"
    'In: sPos = Position string
    '    nMax = Max long/lat value, e.g. 90
    '    sLead = Characters that can preceed the value
    '    bRadians = Calc and return radians, otherwise return degrees
    'In/Out: nPosSave = Evaluated position in new format, either degrees or radians
    'Out: True if valid
    '-------------------------------------------------------------------------------
    Dim bNeg As Boolean
    Dim nPos As Double  'Final value
    Dim nTmp As Double  'Helper variable
    Dim p As Integer    'Pointer in sPos
    Dim q As Integer    'Pointer for search in substring
    Dim j As Integer    'Counter
    Dim sNext As String 'Next char
    Dim bError As Boolean

    ' Commas become dots so Val reads decimal commas.
    sPos = sPos.Trim.Replace(",", ".")
    If (sPos <> "") Then
      If Not bRadians Then
        p = 0
        sNext = sPos.Substring(0, 1).ToUpper
        'Skip first char if not numeric
        If Not IsNumeric(sNext) Then : p += 1 : End If
        bError = True
        bNeg = (sNext = "-") Or (sNext = "S") Or (sNext = "W")
        ' A skipped first character must be a sign or one of the sLead characters.
        If p = 0 Or (sLead & "+-").IndexOf(sNext, StringComparison.InvariantCultureIgnoreCase) <> -1 Then
          'Check for sign at value start or any allowed char for this field
          sPos = sPos.Substring(p).Trim & "|"
          p = 0
          For j = 1 To sPos.Length - 1
            'Alternate search for numbers and cardinal direction
            q = 0
            Do
              'Allow only numbers
              sNext = sPos(p + q)
              If "0123456789.".IndexOf(sNext, StringComparison.InvariantCultureIgnoreCase) = -1 Then : Exit Do : End If
              q += 1
            Loop
            If q = 0 Then : Exit For : End If
            'Gather and parse number values until first illegal char
            nTmp = Val(sPos.Substring(p, q))
            p += q
            ' The first number is degrees and must be below nMax. The second is minutes and the
            ' third is seconds, each below 60. A fourth number fails.
            If j = 1 Then
              'Numeric part can not be >= max value
              If nTmp >= nMax Then : Exit For : Else : nPos = nTmp : End If
            ElseIf j = 2 Then
              'Minutes part can not be >= 60
              If nTmp >= 60 Then : Exit For : Else : nPos += nTmp / 60 : End If
            ElseIf j = 3 Then
              'Otherwise divide by 3600 and add if part < 60
              If nTmp >= 60 Then : Exit For : Else : nPos += nTmp / 3600 : End If
            Else
              'Too many numbers
              Exit For
            End If
            If "*'""".IndexOf(sPos(p)) >= 0 Then : p += 1 : End If
            ' Success requires that only the sentinel follows the last number and its optional *,
            ' ' or " mark. Example: "N51:45:12" gives 51 + 45/60 + 12/3600 = 51.753333.
            If p >= sPos.Length - 1 Then
              'Only delimier following, but ignore
              bError = False
              Exit For
            End If
            q = 0
            Do While (p + q < sPos.Length - 1)
              'Gather and parse alphabetic values until first number or end or '|' char which was added before
              sNext = (sPos.Substring(p + q, 1)).ToUpper
              ' Skips separators such as ':' or '/' until the next digit or letter.
              If "0123456789.,ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(sNext) >= 0 Then : Exit Do : End If
              q += 1
            Loop
            p += q
            ' Stopping on a letter means trailing text, so the input is rejected.
            If Not "0123456789.,*'""".IndexOf(sNext) >= 0 Then : Exit For : End If
          Next 'j
        End If
      Else
        ' Radians are read as degrees are, then converted.
        bError = Not EvaluatePos(sPos, nPos, nMax, sLead, False)
        nPos *= DEG2RAD
      End If

      If Not bError Then
        'Return value
        If bNeg Then : nPos = -nPos : End If
        ' On failure nPosSave is left unchanged.
        nPosSave = nPos
        Return True
      End If
    End If

    'Error
    Return False

  End Function


  Friend Function dw2Lat(ByVal lat As Integer) As Double

    ' 90° north encodes as 0, and the value grows southward.
    Return 90.0# - (lat * KLAT)

  End Function

  Friend Function dw2Lon(ByVal lon As Integer) As Double

    Return (lon * KLON) - 180.0#

  End Function

  Friend Function Lat2dw(ByVal lat As Double) As Integer

    ' CInt rounds to the nearest integer and throws OverflowException outside the Integer range. A
    ' round trip through dw2Lat is exact only to within half a KLAT step.
    Return CInt((90.0# - lat) / KLAT)

  End Function

  Friend Function Lon2dw(ByVal lon As Double) As Integer

    ' -180° encodes as 0.
    Return CInt((lon + 180.0#) / KLON)

  End Function

#End Region

#Region "Gmax format"

  Friend Function Latitude_M_32(ByVal nRadians As Double) As Integer

    ' Metres along the meridian, rounded by CInt.
    Return CInt(nRadians * RAD2M)

  End Function

  Friend Function Latitude_M_48(ByVal nRadians As Double) As String

    Dim n As Long

    ' Metres in 16.16 fixed point. Digits 4–11 of the 16-digit hex are the integer metres and the
    ' last four are the fraction. Example: 1 m gives "000000001h, 00000h".
    n = CLng(nRadians * RAD2M * 65536)
    Return "0" & n.ToString("x16").ToUpper.Substring(4, 8) & "h, 0" & n.ToString("x16").ToUpper.Substring(12) & "h"

  End Function

  Friend Function LatBand(ByVal nRadians As Double) As Short

    ' 512-metre bands. ±90° gives about ±19536, which fits a Short.
    Return CShort(nRadians * RAD2M / 512)

  End Function

  Friend Function PseudoDeg_32(ByVal nRadians As Double) As Integer

    Const k32 As Double = 2147483647.0#

    ' ±180° maps to ±2147483647.
    Return CInt(nRadians * RAD2DEG / 180 * k32)

  End Function

  Friend Function PseudoDeg_48(ByVal nRadians As Double) As String

    Const k64 As Double = 9.2233720368547758E+18

    Dim n As Long
    Dim n32 As Integer
    Dim n16 As Short

    ' k64 is 2^63, so exactly +180° falls outside Long; it is the same meridian as -180°.
    If nRadians * RAD2DEG >= 180 Then nRadians -= TWO_PI
    n = CLng(nRadians * RAD2DEG / 180 * k64)
    ' The upper 32 bits, as a shift keeps them.
    n32 = CInt(n >> 32)
    ' The left shift discards the upper 32 bits. The arithmetic right shift then keeps bits 16–31
    ' of n, sign-extended into a Short.
    n16 = CShort((n << 32) >> 48)
    Return ("0" & n32.ToString("x8") & "h, 0" & n16.ToString("x4") & "h").ToUpper

  End Function

#End Region

End Module
