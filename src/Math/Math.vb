' Two-dimensional geometry helpers for polygons given as TORTERIOPoint arrays: distances, angles,
' rotation, segment intersection, a winding-angle point-in-polygon test, overlap tests, and the
' choice of a label point well inside a polygon. GetAnnPnt drives the most involved path. It casts
' normal rays from each edge midpoint through IntersectionWithArea, which uses IntersectionVector,
' then ranks candidates with GetPntBewertung (clearance to the boundary) and GetPntBewertung3 (how
' centred a point sits on chords in many directions). The module field ActiveTol is shared state
' read by CmpBE, CmpVal, CmpPoint and PointOnLine, so every tolerance comparison depends on its
' current value. GetAnnPnt also keeps its last result in a Static variable that is shared by all
' callers.
Option Strict Off
Option Explicit On
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Namespace Math
Public Module Math

	''' <summary>
	''' Module-wide tolerance read by CmpBE, CmpVal and the two-argument CmpPoint; changing it
	''' changes every comparison. The PointOnLine overload with a Tolerance argument swaps it in for
	''' one call and puts the old value back afterwards.
	''' </summary>
	Private ActiveTol As Double = 0.001
	''' <summary>
	''' Means no distance found yet.
	''' </summary>
	Const FarEnd As Double = Double.MaxValue
	''' <summary>
	''' Smallest x-extent of the first segment that IntersectionVector will divide by; at or below
	''' it the solve switches to the y-extent.
	''' </summary>
	Const NearEnd As Double = 0.001
	Const MaxCenterAngle As Double = 0.8975979010256552
	''' <summary>
	''' Multiplier used by RadToDegree; InvRadiant below is its reciprocal and is used by
	''' DegreeToRad.
	''' </summary>
	Const Radiant As Double = 57.29577951308232
	Const InvRadiant As Double = 0.017453292519943295

	''' <summary>
	''' Z is dropped and set to 0; for example, (0,0) and (4,2) give (2,1,0).
	''' </summary>
	Public Function GetMidPoint(ByRef Pnt1 As TORTERIOPoint, ByRef Pnt2 As TORTERIOPoint) As TORTERIOPoint
		Return New TORTERIOPoint((Pnt1.X + Pnt2.X) / 2, (Pnt1.Y + Pnt2.Y) / 2, 0)

	End Function

	''' <summary>
	''' Moves P1 by dist along the direction PointRotation + π/2 (radians), i.e. perpendicular to
	''' that heading. For example, P1=(0,0), rotation 0 and dist 2 give about (0,2). Adding π to the
	''' rotation gives the opposite side, which is how GetAnnPnt gets both normals of an edge.
	''' </summary>
	Public Function PointNormalDist(ByVal P1 As System.Drawing.PointF, ByVal PointRotation As Double, ByVal dist As Double) As System.Drawing.PointF
		Return New System.Drawing.PointF(P1.X + dist * System.Math.Cos(PointRotation + System.Math.PI / 2.0), P1.Y + dist * System.Math.Sin(PointRotation + System.Math.PI / 2.0))
	End Function

	''' <summary>
	''' Same offset as the PointF overload, built from X and Y only.
	''' </summary>
	Public Function PointNormalDist(ByVal P1 As TORTERIOPoint, ByVal PointRotation As Double, ByVal dist As Double) As TORTERIOPoint
		Return New TORTERIOPoint(P1.X + dist * System.Math.Cos(PointRotation + System.Math.PI / 2.0), P1.Y + dist * System.Math.Sin(PointRotation + System.Math.PI / 2.0))
	End Function

	''' <summary>
	''' Euclidean distance in X/Y, ignoring Z; (0,0) to (3,4) gives 5. If either point is Nothing,
	''' the result is 0.
	''' </summary>
	Public Function GetDist2d(ByRef P1 As TORTERIOPoint, ByRef P2 As TORTERIOPoint) As Double

		On Error Resume Next


		Dim ret = 0.0
		If (P1 IsNot Nothing AndAlso P2 IsNot Nothing) Then
			ret = (System.Math.Sqrt(((P2.X - P1.X) ^ 2) + ((P2.Y - P1.Y) ^ 2)))

		End If
		On Error GoTo 0

		Return ret

	End Function

	''' <summary>
	''' Gets the distance as |dy / sin(atan(dy/dx))|. For dx=3, dy=4 this is atan(4/3)≈0.927,
	''' sin=0.8, 4/0.8=5. The dy=0 case is handled separately because sin(atan(0)) is 0 and the
	''' division would give NaN. If a point is Nothing, both delta lines fail and are skipped under
	''' Resume Next, so the deltas stay 0 and the result is 0.
	''' </summary>
	Public Function GetDist2d_sincos(ByRef P1 As TORTERIOPoint, ByRef P2 As TORTERIOPoint) As Double

		On Error Resume Next
		Dim Ret As Double = 0.0
		Dim tDistX As Double = P2.X - P1.X
		Dim tDistY As Double = P2.Y - P1.Y

		If tDistX = 0 Then
			Ret = System.Math.Abs(tDistY)
		ElseIf tDistY = 0 Then
			Ret = System.Math.Abs(tDistX)
		Else
			Ret = System.Math.Abs(tDistY / System.Math.Sin(System.Math.Atan(tDistY / tDistX)))
		End If
		On Error GoTo 0

		Return Ret

	End Function
	''' <summary>
	''' Signed form of GetDist2d_sincos with no error handling. Apart from the axis cases, the sign
	''' follows dx. For example, (0,0) to (-3,-4) gives -4/0.8 = -5. When dx is 0 the sign follows
	''' dy; when dy is 0 the result is dx itself.
	''' </summary>
	Public Function GetDist2d_sincosPosNeg(ByRef P1 As TORTERIOPoint, ByRef P2 As TORTERIOPoint) As Double
		Dim Ret As Double = 0.0
		Dim tDistX As Double = P2.X - P1.X
		Dim tDistY As Double = P2.Y - P1.Y

		If tDistX = 0 Then
			Ret = tDistY
		ElseIf tDistY = 0 Then
			Ret = tDistX
		Else
			Ret = tDistY / System.Math.Sin(System.Math.Atan(tDistY / tDistX))
		End If

		Return Ret

	End Function

	' Berechnung der Fläche eines beliebigen Polygons (Kreuzprodukte)
	Public Function CalcArea(ByVal tVertizes As ArrayList) As Double
		' Shoelace area with all vertices shifted by the first one: the sum of x_i·(y_{i-1} −
		' y_{i+1}), where the last vertex wraps to vertex 0. Vertex 0's own term is left out
		' because its shifted x is 0. For the square (0,0),(2,0),(2,2),(0,2), the terms for I=1..3
		' are -4, -4 and 0, so |−8/2| = 4. An empty list returns 0.
		If tVertizes.Count > 0 Then
			Dim Area As Double = 0.0#
			Dim I As Integer

			Err.Clear()
			On Error GoTo err_Renamed

			Dim x_0 As Double = CType(tVertizes.Item(0), TORTERIOPoint).X
			Dim y_0 As Double = CType(tVertizes.Item(I), TORTERIOPoint).Y

			For I = 1 To tVertizes.Count - 1
				Dim x_cur As Double
				Dim y_prev As Double
				Dim y_next As Double


				If I = (tVertizes.Count - 1) Then
					x_cur = CType(tVertizes.Item(I), TORTERIOPoint).X - x_0
					y_prev = CType(tVertizes.Item(I - 1), TORTERIOPoint).Y - y_0
					y_next = CType(tVertizes.Item(0), TORTERIOPoint).Y - y_0
				Else
					x_cur = CType(tVertizes.Item(I), TORTERIOPoint).X - x_0
					y_prev = CType(tVertizes.Item(I - 1), TORTERIOPoint).Y - y_0
					y_next = CType(tVertizes.Item(I + 1), TORTERIOPoint).Y - y_0
				End If

				Area = Area + (x_cur * (y_prev - y_next))

			Next I

			' Taking the absolute value makes the result the same for clockwise and
			' counter-clockwise input. Execution then falls into the label, where Err.Number is 0,
			' so this value is kept.
			CalcArea = System.Math.Abs(Area / 2)

' Any failure in the loop, such as an item that is not a TORTERIOPoint, ends here with −1, so
' callers must tell it apart from a real area.
err_Renamed:
			If Err.Number <> 0 Then
				Err.Clear()
				CalcArea = -1.0#
			End If
			On Error GoTo 0
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' Winding-angle test. It takes the direction from tPoint to each vertex, sums the turn between
	''' neighbouring vertices (with wrap-around), and divides the sum by π. For (1,1) in the square
	''' (0,0),(2,0),(2,2),(0,2), the angles are 225°, 315°, 45° and 135°, each step is +90°, the sum
	''' is 2π and the ratio is 2, so the result is 1 (inside). An outside point sums to about 0.
	''' Only 1 or 0 is returned.
	''' </summary>
	Public Function PointInArea(ByVal tPoint As TORTERIOPoint, ByVal tVertizes() As TORTERIOPoint) As Integer
		Dim I As Integer
		Dim angleSum As Double

		Dim dR(tVertizes.Length - 1) As Double
		Dim angles(tVertizes.Length - 1) As Double

		angleSum = 0.0#

		For I = 0 To tVertizes.Length - 1
			angles(I) = AngleFromXAxis(tPoint, tVertizes(I))
		Next

		For I = 0 To tVertizes.Length - 1
			If I = (tVertizes.Length - 1) Then
				dR(I) = angles(0) - angles(I)
			Else
				dR(I) = angles(I + 1) - angles(I)
			End If

			' Brings each step into (−π, π] so it is the shorter turn; otherwise the 315°→45° step
			' above would count as −270° and the sum would no longer be a multiple of 2π.
			If dR(I) <= -System.Math.PI Then dR(I) += 2.0 * System.Math.PI
			If dR(I) > System.Math.PI Then dR(I) -= 2.0 * System.Math.PI

			angleSum += dR(I)
		Next

		angleSum = angleSum / System.Math.PI

		' Must be checked before the Mod test, because 0 Mod 2 is 0 and would otherwise be
		' reported as inside. An even ratio such as ±2 gives 1; an odd one such as 1 gives 0.
		If System.Math.Abs(angleSum) < 0.01 Then
			Return 0 'außen
		ElseIf System.Math.Abs(System.Math.Round(angleSum, 6)) Mod 2 < 0.01 Then
			Return 1 'innen
		Else
			Return 0 'außen (Winkelsumme nicht erhalten)
		End If
	End Function

	''' <summary>
	''' Ret is Static, so it survives across calls and is shared by every caller. With isReadonly
	''' True, the last result is returned without recomputing, even for a different polygon; it is
	''' recomputed only when Ret is Nothing. For each edge, candidates lie halfway between the edge
	''' midpoint and the nearest boundary hit along the edge normal.
	''' </summary>
	Public Function GetAnnPnt(ByVal points() As TORTERIOPoint, ByVal isReadonly As Boolean) As TORTERIOPoint
		'2 Tutorial zur optimierung von Anmerkungen
		Static Ret As TORTERIOPoint = Nothing


		If Not isReadonly Or Ret Is Nothing Then
			Dim annPnts As New List(Of TORTERIOPoint)

			' Extends returns the min and max corners. Their distance (the bounding-box diagonal)
			' is the normal-ray length, so a ray from any edge midpoint reaches across the whole
			' box.
			Dim extentPnts() As TORTERIOPoint = Extends(points)
			'2.1 zuerst sollen mittelpunkte von randstrecken ermittelt werden

			Dim maxLenght As Double = GetDist2d(extentPnts(0), extentPnts(1))

			For I As Integer = 0 To points.Length - 1

				Dim tPnt As TORTERIOPoint = GetMidPoint(points(I), points(((I + 1) Mod points.Length)))

				' Edge direction in [0, 2π); PointNormalDist turns it by +π/2 for the right ray,
				' and the extra π gives the left ray.
				Dim NormalAngle As Double = AngleFromXAxis(points(I), points(((I + 1) Mod points.Length)))
				Dim tPntR As TORTERIOPoint = PointNormalDist(tPnt, NormalAngle, maxLenght)
				Dim tPntL As TORTERIOPoint = PointNormalDist(tPnt, NormalAngle + System.Math.PI, maxLenght)

				'2.2 teilstrecken innerhalb der überhaupt konstruierbaren sollen geprüft werden
				Dim tLineArr(1) As TORTERIOPoint
				tLineArr(0) = tPnt
				tLineArr(1) = tPntL
				' IntersectionWithArea ignores hits at the ray's own start, so the edge the
				' midpoint lies on is skipped and the nearest other edge crossed is returned, or
				' Nothing.
				tPntL = IntersectionWithArea(tLineArr, points)

				tLineArr(0) = tPnt
				tLineArr(1) = tPntR
				tPntR = IntersectionWithArea(tLineArr, points)

				Dim annPnt As TORTERIOPoint = Nothing

				' If only one side hits the polygon, the candidate is the halfway point toward
				' that hit. If neither side hits, the edge gives no candidate.
				If tPntL Is Nothing AndAlso tPntR IsNot Nothing Then
					annPnt = GetMidPoint(tPnt, tPntR)
				ElseIf tPntL IsNot Nothing AndAlso tPntR Is Nothing Then
					annPnt = GetMidPoint(tPnt, tPntL)
				ElseIf tPntL Is Nothing AndAlso tPntR Is Nothing Then
					annPnt = Nothing
					Continue For
				ElseIf tPntL IsNot Nothing AndAlso tPntR IsNot Nothing Then
					' With both hits, tPntL1 is halfway toward the right hit and tPntR1 halfway
					' toward the left hit. Any that PointInArea reports outside is dropped. If
					' both remain, the one nearer the edge midpoint wins, with ties going to
					' tPntR1.
					Dim tPntR1 As TORTERIOPoint
					Dim tPntL1 As TORTERIOPoint

					tPntL1 = GetMidPoint(tPnt, tPntR)
					tPntR1 = GetMidPoint(tPnt, tPntL)

					If tPntL1 IsNot Nothing AndAlso PointInArea(tPntL1, points) = 0 Then tPntL1 = Nothing
					If tPntR1 IsNot Nothing AndAlso PointInArea(tPntR1, points) = 0 Then tPntR1 = Nothing

					If tPntL1 Is Nothing AndAlso tPntR1 Is Nothing Then
						annPnt = Nothing
						Continue For
					ElseIf tPntL1 Is Nothing AndAlso tPntR1 IsNot Nothing Then
						annPnt = tPntR1
					ElseIf tPntR1 Is Nothing AndAlso tPntL1 IsNot Nothing Then
						annPnt = tPntL1
					ElseIf GetDist2d(tPnt, tPntL1) < GetDist2d(tPnt, tPntR1) Then
						annPnt = tPntL1
					Else
						annPnt = tPntR1
					End If

				End If

				If annPnt IsNot Nothing Then
					annPnts.Add(annPnt)
				End If
			Next
			' möglichkeit für optimierungsverfahren ein gruppe von vergleichspunkten bilden
			Dim ver As Double = 0 ' wird als vergleichswert für die rückgabepunkte herangezogen
			Dim tempAnnPnt As TORTERIOPoint = Nothing
			Dim tempAnnLst As New List(Of TORTERIOPoint)
			' Keeps each candidate whose clearance beats 90% of the best seen so far. Earlier
			' entries are never removed, so scores 1, 5, 4 leave {1, 5}: 4 is below 0.9·5=4.5.
			For Each tPntt As TORTERIOPoint In annPnts
				Dim tbewert As Double = GetPntBewertung(tPntt, points)
				If tbewert > 0.9 * ver Then
					tempAnnLst.Add(tPntt)
					If tbewert > ver Then

						ver = tbewert
					End If
				End If
			Next
			ver = 0
			' A single survivor is used directly. Otherwise the highest GetPntBewertung3 count
			' over 40 directions wins, and ties keep the earlier point. An empty list, or all
			' counts being 0, leaves Ret as Nothing.
			If tempAnnLst.Count = 1 Then
				Ret = tempAnnLst(0)

			Else
				For Each tPntt As TORTERIOPoint In tempAnnLst
					Dim tbewert3 As Integer = GetPntBewertung3(tPntt, points, 40)

					If tbewert3 > ver Then

						tempAnnPnt = tPntt
						ver = tbewert3
					End If
				Next
				Ret = tempAnnPnt
			End If
		End If


		Return Ret

	End Function

	''' <summary>
	''' Direction of p1→p2 in radians within [0, 2π). Atan gives (−π/2, π/2), and the branches move
	''' it into the right quadrant. For example, (0,0)→(−1,1) gives atan(−1) + π = 3π/4. When
	''' dx&gt;0 and dy=0, or when the points are identical, no branch applies and the result is 0.
	''' </summary>
	Public Function AngleFromXAxis(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Double
		Dim tDeltaX As Double
		Dim tDeltaY As Double

		tDeltaX = (p2.X - p1.X)
		tDeltaY = (p2.Y - p1.Y)

		If (tDeltaX <> 0.0#) Then
			AngleFromXAxis = System.Math.Atan(tDeltaY / tDeltaX)
		End If

		If (tDeltaX = 0.0# And tDeltaY > 0.0#) Then
			AngleFromXAxis = (System.Math.PI / 2.0)
		ElseIf (tDeltaX = 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (3 * System.Math.PI / 2.0)
		ElseIf (tDeltaY = 0.0 And tDeltaX < 0.0) Then
			AngleFromXAxis = System.Math.PI
		ElseIf (tDeltaX > 0.0 And tDeltaY > 0.0) Then
			AngleFromXAxis = AngleFromXAxis
		ElseIf (tDeltaX < 0.0 And tDeltaY > 0.0) Then
			AngleFromXAxis = (System.Math.PI + AngleFromXAxis)
		ElseIf (tDeltaX < 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (System.Math.PI + AngleFromXAxis)
		ElseIf (tDeltaX > 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (2 * System.Math.PI + AngleFromXAxis)
		End If

		Return AngleFromXAxis
	End Function

	''' <summary>
	''' Same quadrant logic as AngleFromXAxis, using a local variable for the PointF coordinates.
	''' </summary>
	Public Function AngleFromXAxisPointF(ByVal p1 As System.Drawing.PointF, ByVal p2 As System.Drawing.PointF) As Double
		Dim tDeltaX As Double
		Dim tDeltaY As Double
		Dim AngleFromXAxis As Double

		tDeltaX = (p2.X - p1.X)
		tDeltaY = (p2.Y - p1.Y)

		If (tDeltaX <> 0.0#) Then
			AngleFromXAxis = System.Math.Atan(tDeltaY / tDeltaX)
		End If

		If (tDeltaX = 0.0# And tDeltaY > 0.0#) Then
			AngleFromXAxis = (System.Math.PI / 2.0)
		ElseIf (tDeltaX = 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (3 * System.Math.PI / 2.0)
		ElseIf (tDeltaY = 0.0 And tDeltaX < 0.0) Then
			AngleFromXAxis = System.Math.PI
		ElseIf (tDeltaX > 0.0 And tDeltaY > 0.0) Then
			AngleFromXAxis = AngleFromXAxis
		ElseIf (tDeltaX < 0.0 And tDeltaY > 0.0) Then
			AngleFromXAxis = (System.Math.PI + AngleFromXAxis)
		ElseIf (tDeltaX < 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (System.Math.PI + AngleFromXAxis)
		ElseIf (tDeltaX > 0.0 And tDeltaY < 0.0) Then
			AngleFromXAxis = (2 * System.Math.PI + AngleFromXAxis)
		End If

		Return AngleFromXAxis
	End Function

	''' <summary>
	''' Solves g11 + ip1·(g12−g11) = g21 + ip2·(g22−g21). It divides by the first segment's
	''' x-extent; if that extent is at most NearEnd, or the lines are parallel (rest=0), it
	''' re-solves with the y-extent. For example, (0,0)-(2,0) against (1,−1)-(1,1) gives rest=2,
	''' ip2=0.5, ip1=0.5, and the point (1,0). If the y-based solve also fails (TooSteep2), the
	''' result is Nothing.
	''' </summary>
	Public Function IntersectionVector(ByVal g11 As TORTERIOPoint, ByVal g12 As TORTERIOPoint, ByVal g21 As TORTERIOPoint, ByVal g22 As TORTERIOPoint, Optional ByVal Ext1 As Boolean = True, Optional ByVal Ext2 As Boolean = False, Optional ByVal GetEndpoints As Boolean = True) As TORTERIOPoint
		Dim Ret As TORTERIOPoint = Nothing
		Dim ipx As Double
		Dim ipy As Double
		Dim rest As Double
		Dim ip1 As Double
		Dim ip2 As Double
		Dim TooSteep As Boolean
		Dim TooSteep2 As Boolean

		If System.Math.Abs(g12.X - g11.X) > NearEnd Then
			rest = g22.Y - g21.Y - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))
			If rest <> 0 Then
				ip2 = ((g11.Y - g21.Y) + (g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X))) / rest
				ip1 = ((g21.X - g11.X) / (g12.X - g11.X)) + (g22.X - g21.X) * ip2 / (g12.X - g11.X)
			Else
				TooSteep = True
			End If
		Else
			TooSteep = True
		End If

		If TooSteep = True Then
			If (g12.Y - g11.Y) <> 0 Then
				rest = g22.X - g21.X - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))
				If rest <> 0 Then
					ip2 = ((g11.X - g21.X) + (g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))) / rest
					ip1 = ((g21.Y - g11.Y) / (g12.Y - g11.Y)) + (g22.Y - g21.Y) * ip2 / (g12.Y - g11.Y)
				Else
					TooSteep2 = True
				End If
			ElseIf (g12.Y - g11.Y) = 0 Then
				TooSteep2 = True
			End If
		End If

		' And binds tighter than Or, so each test reads "parameter within [−0.0001, 1.0001], or
		' that line is extended". The small margin lets hits just past a segment end count.
		If (ip1 >= -1.0E-04 And ip1 <= 1.0001 Or Ext1) Then

			If (ip2 >= -1.0E-04 And ip2 <= 1.0001 Or Ext2) Then

				If TooSteep2 = False Then
					ipx = g11.X + (g12.X - g11.X) * ip1
					ipy = g11.Y + (g12.Y - g11.Y) * ip1
					Ret = New TORTERIOPoint((ipx), (ipy), 0)

				End If
			End If
		End If
		If Ret IsNot Nothing Then Ret = New TORTERIOPoint(Ret.X, Ret.Y, Ret.Z, Ret.Rotation)
		Return Ret
	End Function

	''' <summary>
	''' Intersects the segment tLine(0)→tLine(1) with every polygon edge, including the closing edge
	''' through Mod, with both sides bounded. Hits within ActiveTol of either tLine end are
	''' discarded, and the hit nearest tLine(0) is returned. If no edge qualifies, the result is
	''' Nothing.
	''' </summary>
	Public Function IntersectionWithArea(ByVal tLine() As TORTERIOPoint, ByVal Area() As TORTERIOPoint) As TORTERIOPoint
		Dim IPoint As TORTERIOPoint
		Dim IPoint1 As TORTERIOPoint = Nothing
		Dim I As Integer
		Dim Dist As Double

		Dist = FarEnd
		For I = 0 To Area.Length - 1
			IPoint = IntersectionVector(tLine(0), tLine(1), Area(I), Area((I + 1) Mod Area.Length), False, False, False)
			If IPoint IsNot Nothing Then
				If Not CmpPoint(IPoint, tLine(0)) AndAlso Not CmpPoint(IPoint, tLine(1)) Then
					Dim tDist As Double

					tDist = GetDist2d(tLine(0), IPoint)
					If tDist < Dist Then
						Dist = tDist
						IPoint1 = IPoint
					End If
				End If
			End If
		Next I

		Return IPoint1
	End Function

	''' <summary>
	''' Gives at most one point per edge of areaOne, including the closing edge: the crossing with
	''' areaTwo nearest that edge's start. Edges with no crossing add nothing.
	''' </summary>
	Public Function IntersectionAreaWithArea(ByVal areaOne() As TORTERIOPoint, ByVal areaTwo() As TORTERIOPoint) As List(Of TORTERIOPoint)
		Dim retList As New List(Of TORTERIOPoint)
		For I As Integer = 0 To areaOne.Length - 1
			Dim g As TORTERIOPoint() = New TORTERIOPoint(1) {}
			g(0) = areaOne(I)
			If I = areaOne.Length - 1 Then
				g(1) = areaOne(0)
			Else
				g(1) = areaOne(I + 1)
			End If
			Dim ip As TORTERIOPoint = IntersectionWithArea(g, areaTwo)
			If Not ip Is Nothing Then
				retList.Add(ip)
			End If
		Next
		Return retList
	End Function

	''' <summary>
	''' Clearance score: the smallest distance from tPnt to the polygon boundary. Per edge this is
	''' the distance to vertex I, replaced by the perpendicular distance when its foot lies on that
	''' edge and is shorter. A larger value means more room around the point.
	''' </summary>
	Public Function GetPntBewertung(ByVal tPnt As TORTERIOPoint, ByVal tVerts() As TORTERIOPoint) As Double
		Dim Dist As Double

		Dist = FarEnd
		For I As Integer = 0 To tVerts.Length - 1
			Dim tDist1 As Double = GetDist2d(tPnt, tVerts(I))

			' Placeholder only; NormalDist overwrites it through ByRef, and sets it to Nothing
			' when the foot is off the edge.
			Dim npnt As New TORTERIOPoint(0, 0, 0)

			Dim tDist As Double = NormalDist(tVerts(I), tVerts(((I + 1) Mod tVerts.Length)), tPnt, npnt)

			If npnt IsNot Nothing AndAlso PointOnLine(tVerts(I), tVerts(((I + 1) Mod tVerts.Length)), npnt) AndAlso tDist < tDist1 Then
				tDist1 = tDist
			End If
			If tDist1 < Dist Then
				Dist = tDist1

			End If
		Next I

		Return Dist
	End Function

	Public Function GetPntBewertung3(ByVal tPnt As TORTERIOPoint, ByVal tVerts() As TORTERIOPoint, ByVal tAngCount As Integer) As Integer

		Dim tExtends() As Double = GetAreaExtents(tVerts)
		Dim tDistMax As Double

		Dim tPntExtB As TORTERIOPoint = New TORTERIOPoint(tExtends(0), tExtends(1), 0)
		Dim tPntExtE As TORTERIOPoint = New TORTERIOPoint(tExtends(2), tExtends(3), 0)
		' Three times the bounding-box diagonal, so rays from any point in the box leave the
		' polygon.
		tDistMax = 3 * GetDist2d(tPntExtB, tPntExtE)

		'Bestimmen der Winkelschrittweite
		If tAngCount Mod 2 <> 0 Then
			tAngCount = tAngCount + 1
		End If
		' An odd count is raised to the next even number first (41 → 42), so half a turn is a
		' whole number of steps.
		Dim tStepAng As Double = ((2 * System.Math.PI) / tAngCount)

		Dim gPnts() As TORTERIOPoint = New TORTERIOPoint(2) {}
		Dim gBPnts() As TORTERIOPoint = New TORTERIOPoint(2) {}
		Dim tPntL2 As TORTERIOPoint
		Dim tPntR2 As TORTERIOPoint

		'2.2 teilstrecken innerhalb der überhaupt konstruierbaren sollen geprüft werden
		Dim tPntR1 As TORTERIOPoint = New TORTERIOPoint((tPnt.X + tDistMax), tPnt.Y, tPnt.Z)
		Dim tPntL1 As TORTERIOPoint = New TORTERIOPoint((tPnt.X - tDistMax), tPnt.Y, tPnt.Z)

		'jetzt winkelweise den mitteklpunkt aufweiten
		Dim tCount As Integer = 0
		Dim tDist As Double
		Dim tDist1 As Double

		For I As Integer = 0 To System.Math.Round((tAngCount / 2), 0)
			tPntR2 = RotateVector(tPnt, tPntR1, (I * tStepAng))
			tPntL2 = RotateVector(tPnt, tPntL1, (I * tStepAng))
			gPnts(0) = tPnt
			gPnts(1) = tPntR2

			gBPnts(0) = tPnt
			gBPnts(1) = tPntL2

			tPntR2 = IntersectionWithArea(gPnts, tVerts)
			tPntL2 = IntersectionWithArea(gBPnts, tVerts)

			If Not tPntR2 Is Nothing AndAlso Not tPntL2 Is Nothing Then ' Strcke ist nicht null
				tDist = GetDist2d(tPntL2, tPntR2)
				tDist1 = GetDist2d(tPnt, tPntL2)

				' Example: a chord of length 10 with the left hit 4.5 away counts; 3 away does
				' not.
				If tDist1 > tDist * 0.4 AndAlso tDist1 < tDist * 0.6 Then
					tCount = tCount + 1
				End If
			End If


		Next
		Return tCount
	End Function

	''' <summary>
	''' Perpendicular foot of Pnt on the segment gp1–gp2. It builds a point one unit along the
	''' normal from Pnt, then intersects that unbounded line with the bounded segment. The foot
	''' comes back through vPoint. If there is no foot on the segment, the result is −1 and vPoint
	''' is set to Nothing.
	''' </summary>
	Public Function NormalDist(ByRef gp1 As TORTERIOPoint, ByRef gp2 As TORTERIOPoint, ByRef Pnt As TORTERIOPoint, ByRef vPoint As TORTERIOPoint) As Double
		Dim Dist As Double
		Dim tAngle As Double
		Dim nPnt As TORTERIOPoint

		tAngle = AngleFromXAxis(gp1, gp2)
		nPnt = PointNormalDist(Pnt, tAngle, 1)
		vPoint = IntersectionVector(Pnt, nPnt, gp1, gp2, True, False, False)
		If vPoint IsNot Nothing Then
			If PointOnLine(gp1, gp2, vPoint) Then
				Dist = GetDist2d(Pnt, vPoint)
			Else
				vPoint = Nothing
				Dist = -1
			End If
		Else
			Dist = -1
		End If

		Return Dist
	End Function
	''' <summary>
	''' Like NormalDist, but the gp1–gp2 line is unbounded, so any non-parallel case finds a foot.
	''' The distance is signed through GetDist2d_sincosPosNeg. The result is −1 only when no
	''' intersection is found.
	''' </summary>
	Public Function NormalDistExtendet(ByRef gp1 As TORTERIOPoint, ByRef gp2 As TORTERIOPoint, ByRef Pnt As TORTERIOPoint, ByRef vPoint As TORTERIOPoint) As Double
		Dim Dist As Double
		Dim tAngle As Double
		Dim nPnt As TORTERIOPoint

		tAngle = AngleFromXAxis(gp1, gp2)
		nPnt = PointNormalDist(Pnt, tAngle, 1)
		vPoint = IntersectionVector(Pnt, nPnt, gp1, gp2, True, True, False)
		If vPoint IsNot Nothing Then
			Dist = GetDist2d_sincosPosNeg(Pnt, vPoint)
		Else
			Dist = -1
		End If

		Return Dist
	End Function

	''' <summary>
	''' Any exception leaves the result False, and ActiveTol is restored either way.
	''' </summary>
	Public Function PointOnLine(ByVal g1 As TORTERIOPoint, ByVal g2 As TORTERIOPoint, ByVal Pnt As TORTERIOPoint, ByVal Tolerance As Double) As Boolean
		Dim oTolVal As Double
		oTolVal = ActiveTol
		ActiveTol = Tolerance
		Try
			PointOnLine = PointOnLine(g1, g2, Pnt)
		Catch ex As Exception
		End Try
		ActiveTol = oTolVal
	End Function

	''' <summary>
	''' First a tolerant bounding-box check, then a comparison of the line's slope with the slope
	''' g1→Pnt within ActiveTol. For g1=(0,0), g2=(4,2), Pnt=(2,1), both slopes are 0.5, so the
	''' result is True. For a vertical line, both slopes are infinite. When Pnt equals g1 the slope
	''' is NaN, so the endpoint test decides.
	''' </summary>
	Public Function PointOnLine(ByVal g1 As TORTERIOPoint, ByVal g2 As TORTERIOPoint, ByVal Pnt As TORTERIOPoint) As Boolean
		Dim AngLI As Double
		Dim AngPG1 As Double
		If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
			AngLI = (g2.Y - g1.Y) / (g2.X - g1.X)
			AngPG1 = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)
			If CmpVal(AngLI, AngPG1) OrElse (Double.IsInfinity(AngLI) AndAlso Double.IsInfinity(AngPG1)) Then
				PointOnLine = True
			ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
				PointOnLine = True
			ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
				PointOnLine = True
			Else
				PointOnLine = (CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt))
			End If
		Else
			PointOnLine = False
		End If
	End Function


	''' <summary>
	''' True when CheckVal lies strictly inside the range between the two values widened by
	''' ActiveTol, in either argument order; otherwise the result defaults to False.
	''' </summary>
	Public Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
		If Val1 < Val2 Then
			If CheckVal > (Val1 - ActiveTol) AndAlso CheckVal < (Val2 + ActiveTol) Then CmpBE = True
		Else
			If CheckVal < (Val1 + ActiveTol) AndAlso CheckVal > (Val2 - ActiveTol) Then CmpBE = True
		End If
	End Function

	''' <summary>
	''' True when Val1 lies strictly inside Val2 ± ActiveTol.
	''' </summary>
	Public Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
		CmpVal = (Val1 > (Val2 - ActiveTol)) AndAlso (Val1 < (Val2 + ActiveTol))
	End Function

	Public Function CmpPoint(ByVal Pnt1 As TORTERIOPoint, ByVal Pnt2 As TORTERIOPoint) As Boolean
		Return CmpPoint(Pnt1, Pnt2, ActiveTol)

	End Function

	''' <summary>
	''' Inclusive tolerance box on X and Y; Z is ignored.
	''' </summary>
	Public Function CmpPoint(ByVal Pnt1 As TORTERIOPoint, ByVal Pnt2 As TORTERIOPoint, ByVal tol As Double) As Boolean
		Return (Pnt1.X - tol <= Pnt2.X AndAlso Pnt1.X + tol >= Pnt2.X AndAlso Pnt1.Y - tol <= Pnt2.Y AndAlso Pnt1.Y + tol >= Pnt2.Y)
	End Function

	''' <summary>
	''' Returns {minX, minY, maxX, maxY} in indexes 0–3, and index 4 stays 0. With Nothing or fewer
	''' than two vertices, all five entries are 0.
	''' </summary>
	Public Function GetAreaExtents(ByRef Vertizes() As TORTERIOPoint) As Double()
		Dim bVertex As New TORTERIOPoint(FarEnd, FarEnd, 0)
		Dim eVertex As New TORTERIOPoint(Double.MinValue, Double.MinValue, 0)
		Dim arrRet(4) As Double

		If Vertizes IsNot Nothing AndAlso Vertizes.Length > 1 Then

			For Each Vert As TORTERIOPoint In Vertizes
				With Vert
					'Minimum
					If (.X < bVertex.X) Then
						bVertex.X = .X
					End If
					If (.Y < bVertex.Y) Then
						bVertex.Y = .Y
					End If
					'Maximum
					If (.X > eVertex.X) Then
						eVertex.X = .X
					End If
					If (.Y > eVertex.Y) Then
						eVertex.Y = .Y
					End If
				End With
			Next


			arrRet.SetValue(bVertex.X, 0)
			arrRet.SetValue(bVertex.Y, 1)
			arrRet.SetValue(eVertex.X, 2)
			arrRet.SetValue(eVertex.Y, 3)
		End If

		Return arrRet
	End Function

	''' <summary>
	''' Rotates Varpoint about FixPoint by Angle radians (counter-clockwise with y up); the result's
	''' Z is 0. For example, FixPoint (1,0), Varpoint (2,0) and π/2 give (1,1).
	''' </summary>
	Public Function RotateVector(ByVal FixPoint As TORTERIOPoint, ByVal Varpoint As TORTERIOPoint, ByVal Angle As Double) As TORTERIOPoint
		Dim tPnt As New TORTERIOPoint((Varpoint.X - FixPoint.X), (Varpoint.Y - FixPoint.Y), 0)
		Dim tx As Double
		Dim ty As Double
		Try

			tx = tPnt.X
			ty = tPnt.Y

			tPnt.X = tx * System.Math.Cos(Angle) - ty * System.Math.Sin(Angle)
			tPnt.Y = tx * System.Math.Sin(Angle) + ty * System.Math.Cos(Angle)


			tPnt.X += FixPoint.X
			tPnt.Y += FixPoint.Y

		Catch ex As Exception

		End Try

		Return tPnt
	End Function

	''' <summary>
	''' Same rotation, computed in Double and stored back into the Single fields of PointF.
	''' </summary>
	Public Function RotateVector(ByVal FixPoint As System.Drawing.PointF, ByVal Varpoint As System.Drawing.PointF, ByVal Angle As Double) As System.Drawing.PointF
		Dim tPnt As New System.Drawing.PointF((Varpoint.X - FixPoint.X), (Varpoint.Y - FixPoint.Y))
		Dim tx As Double
		Dim ty As Double
		Try

			tx = tPnt.X
			ty = tPnt.Y

			tPnt.X = tx * System.Math.Cos(Angle) - ty * System.Math.Sin(Angle)
			tPnt.Y = tx * System.Math.Sin(Angle) + ty * System.Math.Cos(Angle)

			tPnt.X += FixPoint.X
			tPnt.Y += FixPoint.Y
		Catch ex As Exception

		End Try

		Return tPnt
	End Function

	''' <summary>
	''' Writes each rotated point back into the given array and returns that same array.
	''' </summary>
	Public Function RotatePoints(ByVal fixPoint As System.Drawing.PointF, ByVal points() As System.Drawing.PointF, ByVal angleRad As Double) As System.Drawing.PointF()


		For i As Integer = 0 To points.Length - 1
			points(i) = RotateVector(fixPoint, points(i), angleRad)
		Next

		Return points
	End Function

	''' <summary>
	''' Tests only edges I→I+1; there is no closing edge from the last point back to the first.
	''' </summary>
	Public Function PointOnArea(ByVal Area() As TORTERIOPoint, ByVal pnt As TORTERIOPoint) As Boolean
		Dim Ret As Boolean = False
		For I As Integer = 0 To Area.Length - 2
			If PointOnLine(Area(I), Area(I + 1), pnt) Then
				Ret = True
				Exit For
			End If
		Next
		Return Ret
	End Function
	''' <summary>
	''' True when p1 matches a vertex and p2 matches a neighbour of that vertex, in either
	''' direction, using ActiveTol. There is no wrap from the last vertex to the first.
	''' </summary>
	Public Function LineOnArea(ByVal Area As ISHGPolyLine, ByVal p1 As ISHGPoint, ByVal p2 As ISHGPoint) As Boolean
		Dim Ret As Boolean = False
		For I As Integer = 0 To Area.Points.Length - 1
			If CmpPoint(p1, Area.Points(I)) Then
				' AndAlso binds tighter than OrElse, so the previous-vertex test needs I > 0 and the
				' next-vertex test needs a vertex after I.
				If I > 0 AndAlso CmpPoint(p2, Area.Points(I - 1)) OrElse I < Area.Points.Length - 1 AndAlso CmpPoint(p2, Area.Points(I + 1)) Then
					Ret = True


				End If
			End If

		Next

		Return Ret
	End Function
	Public Function AreaOverLapArea(ByVal Area1 As ISHGPolyLine, ByVal Area2 As ISHGPolyLine) As Boolean

		Return AreaOverLapArea(Area1.Points, Area2.Points)

	End Function
	''' <summary>
	''' Checks in order: vertices and edge midpoints of Area1 inside Area2, Area1's last vertex,
	''' then the same for Area2 inside Area1, and finally any Area1 vertex lying on Area2's edges.
	''' The first positive check ends the search.
	''' </summary>
	Public Function AreaOverLapArea(ByVal Area1() As TORTERIOPoint, ByVal Area2() As TORTERIOPoint) As Boolean
		Dim Ret As Boolean = False

		For I As Integer = 0 To Area1.Length - 2
			If PointInArea(Area1(I), Area2) <> 0 OrElse
				PointInArea(GetMidPoint(Area1(I), Area1(I + 1)), Area2) <> 0 Then
				Ret = True
				Exit For
			End If
		Next

		If Ret = False Then
			If PointInArea(Area1(Area1.Length - 1), Area2) <> 0 Then
				Ret = True

			Else
				For I As Integer = 0 To Area2.Length - 2
					If PointInArea(Area2(I), Area1) <> 0 OrElse
						PointInArea(GetMidPoint(Area2(I), Area2(I + 1)), Area1) <> 0 Then
						Ret = True
						Exit For
					End If
				Next

				If Ret = False Then
					If PointInArea(Area2(Area2.Length - 1), Area1) <> 0 Then
						Ret = True
					Else
						For Each P As TORTERIOPoint In Area1
							If PointOnArea(Area2, P) Then
								Ret = True
								Exit For
							End If
						Next
					End If
				End If
			End If
		End If

		Return Ret

	End Function

	''' <summary>
	''' Each segment of each line that matches a polygon edge becomes a new two-point ISHGPolyLine
	''' named with a fresh GUID string. Any exception returns Nothing instead of a partial list.
	''' </summary>
	Public Function LinesOnPoly(ByVal tPoly As ISHGPolyLine, ByVal tLines As List(Of ISHGPolyLine)) As List(Of ISHGPolyLine)
		Try
			Dim retList As New List(Of ISHGPolyLine)
			For Each Line As ISHGPolyLine In tLines


				For I As Integer = 0 To Line.Points.Length - 2
					If LineOnArea(tPoly, Line.Points(I), Line.Points(I + 1)) Then
						Dim Pnts(1) As TORTERIOPoint
						Pnts(0) = Line.Points(I)
						Pnts(1) = Line.Points(I + 1)
						retList.Add((New ISHGPolyLine(System.Guid.NewGuid.ToString, Pnts, False)))
					End If
				Next
			Next

			Return retList
		Catch ex As Exception
			Return Nothing
		End Try


	End Function

	''' <summary>
	''' Keeps the polylines that AreaOverLapArea reports as overlapping tPoly. An exception returns
	''' Nothing.
	''' </summary>
	Public Function PolysIntPoly(ByVal tPoly As ISHGPolyLine, ByVal tPolys As List(Of ISHGPolyLine)) As List(Of ISHGPolyLine)
		Try
			Dim retList As New List(Of ISHGPolyLine)
			For Each Poly As ISHGPolyLine In tPolys
				If AreaOverLapArea(Poly, tPoly) Then
					retList.Add(Poly)
				End If
			Next

			Return retList
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	Public Function RadToDegree(ByVal rad As Double) As Double
		Return rad * Radiant
	End Function

	Public Function DegreeToRad(ByVal degree As Double) As Double
		Return degree * InvRadiant
	End Function

	''' <summary>
	''' Rounds X and Y to 4 decimals, then orders the points by X in a single pass: a point with X ≤
	''' the current first is put in front, any other is appended. Each pair is then swapped so the
	''' higher Y comes first. At least four points are needed. For (0,0),(0,1),(1,0),(1,1), the
	''' result is (0,1),(0,0),(1,1),(1,0).
	''' </summary>
	Public Function SortRectanglePoints(ByVal Points() As TORTERIOPoint) As List(Of TORTERIOPoint)
		Dim gPoints As New List(Of TORTERIOPoint)


		For Each p As TORTERIOPoint In Points
			p.X = System.Math.Round(p.X, 4)
			p.Y = System.Math.Round(p.Y, 4)
		Next

		For Each p As TORTERIOPoint In Points
			If gPoints.Count = 0 Then
				gPoints.Add(p)
			Else
				If p.X <= gPoints(0).X Then
					gPoints.Insert(0, p)
				Else
					gPoints.Add(p)
				End If
			End If

		Next

		If gPoints(0).Y < gPoints(1).Y Then
			Dim tp1 As TORTERIOPoint = gPoints(1)
			gPoints(1) = gPoints(0)
			gPoints(0) = tp1
		End If

		If gPoints(2).Y < gPoints(3).Y Then
			Dim tp1 As TORTERIOPoint = gPoints(2)
			gPoints(2) = gPoints(3)
			gPoints(3) = tp1
		End If

		Return gPoints

	End Function

	''' <summary>
	''' gibt alle segmente eines punktarrays zurück
	''' </summary>
	''' <param name="points">segment</param>
	''' <param name="isClosed">soll die letzte mit dem ersten Punkt verbunden werden</param>
	Public Function GetSegmentPoints(ByVal points As TORTERIOPoint(), ByVal isClosed As Boolean) As List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))
		' n points give n−1 pairs, plus the last→first pair when isClosed. A single closed point
		' pairs with itself. Nothing or an empty array gives an empty list.
		Dim out As New List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))

		If points IsNot Nothing AndAlso points.Length > 0 Then
			For i As Integer = 0 To points.Length - 1
				Dim point1 As TORTERIOPoint = points(i)
				Dim point2 As TORTERIOPoint = Nothing
				If i = points.Length - 1 AndAlso isClosed = True Then
					point2 = points(0)
				ElseIf i < points.Length - 1 Then
					point2 = points(i + 1)
				End If

				If point2 IsNot Nothing Then
					out.Add(New Tuple(Of TORTERIOPoint, TORTERIOPoint)(point1, point2))
				End If
			Next

		End If

		Return out
	End Function
	''' <summary>
	''' gibt alle Segmente eines punktarrays zurück
	''' </summary>
	''' <param name="points">segment</param>
	''' <param name="isClosed">soll die letzte mit dem ersten Punkt verbunden werden</param>
	Public Function GetSegments(ByVal points As TORTERIOPoint(), ByVal isClosed As Boolean) As List(Of ISHGPolyLine.TORTERIOSegment)
		' Same pairing as GetSegmentPoints, producing TORTERIOSegment objects.
		Dim out As New List(Of ISHGPolyLine.TORTERIOSegment)

		If points IsNot Nothing AndAlso points.Length > 0 Then
			For i As Integer = 0 To points.Length - 1
				Dim point1 As TORTERIOPoint = points(i)
				Dim point2 As TORTERIOPoint = Nothing
				If i = points.Length - 1 AndAlso isClosed = True Then
					point2 = points(0)
				ElseIf i < points.Length - 1 Then
					point2 = points(i + 1)
				End If

				If point2 IsNot Nothing Then
					out.Add(New ISHGPolyLine.TORTERIOSegment(point1, point2))
				End If
			Next

		End If

		Return out
	End Function
	''' <summary>
	''' Returns {min corner, max corner}. Unlike GetAreaExtents there is no size check, so an empty
	''' array returns corners left at FarEnd and Double.MinValue.
	''' </summary>
	Public Function Extends(points As TORTERIOPoint()) As TORTERIOPoint()
		Dim bVertex As New TORTERIOPoint(FarEnd, FarEnd)
		Dim eVertex As New TORTERIOPoint(Double.MinValue, Double.MinValue)
		For Each Vert As TORTERIOPoint In points
			With Vert
				'Minimum
				If (.X < bVertex.X) Then
					bVertex.X = .X
				End If
				If (.Y < bVertex.Y) Then
					bVertex.Y = .Y
				End If
				'Maximum
				If (.X > eVertex.X) Then
					eVertex.X = .X
				End If
				If (.Y > eVertex.Y) Then
					eVertex.Y = .Y
				End If
			End With
		Next

		Return {bVertex, eVertex}

	End Function
End Module
End Namespace
