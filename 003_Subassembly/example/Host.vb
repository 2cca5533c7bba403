' Does the host program's part: builds the corridor state an input file names, makes it current
' and calls the subassembly's public entry points as the host does.
Public Module Host

    Public Sub Main(ByVal args As String())
        ' `Report` reads the state `Run` made current.
        Run(IO.File.ReadAllLines(args(0)))
        Report()
    End Sub

    Private Function Num(ByVal text As String) As Double
        ' Parsing with the invariant culture keeps the decimal point the same on every locale.
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    ' The words after the first n fields, joined: a name that may hold spaces.
    Private Function Rest(ByVal f As String(), ByVal n As Integer) As String
        ' For example, "mark 10 2 100 Left Edge" with n = 4 gives "Left Edge".
        Return String.Join(" ", f.Skip(n))
    End Function

    Public Function Run(ByVal lines As String()) As CorridorState
        Dim db As New Database()
        ' The new database is the working database, so the subassembly's transactions act on it.
        HostApplicationServices.WorkingDatabase = db
        Dim state As New CorridorState()
        ' The state is made current before any line is read, because the entry points called below
        ' read `CorridorState.Current`.
        CorridorState.Current = state
        ' Alignments are kept by name so later target and superelevation lines can refer to them.
        Dim alignments As New Dictionary(Of String, Alignment)
        ' This stays Nothing without a "subassembly" line, and the calls at the end then fail.
        Dim subassembly As SATemplate = Nothing
        ' Value lines are held back until the subassembly has declared its parameters.
        Dim values As New List(Of String())
        Dim targets As New List(Of String())
        For Each line As String In lines
            Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length = 0 OrElse f(0).StartsWith("#") Then Continue For
            Select Case f(0)
                Case "subassembly"
                    ' The class is found by name in the Subassembly namespace. A later line
                    ' replaces an earlier one.
                    subassembly = CType(Activator.CreateInstance(GetType(SATemplate).Assembly.GetType("Subassembly." & f(1))), SATemplate)
                Case "mode"
                    state.Mode = [Enum].Parse(Of CorridorMode)(f(1))
                Case "release"
                    state.Release = CInt(f(1))
                Case "alignment"
                    ' Fields are name, start x, start y, direction in degrees, start station and
                    ' length. A direction of 90 becomes π/2 radians.
                    Dim a As New Alignment With {.StartX = Num(f(2)), .StartY = Num(f(3)), .Direction = Num(f(4)) * Math.PI / 180.0, .StartStation = Num(f(5)), .Length = Num(f(6))}
                    db.Add(a)
                    alignments(f(1)) = a
                    ' The first alignment declared becomes the current one.
                    If state.CurrentAlignmentId.IsNull Then state.CurrentAlignmentId = a.ObjectId
                Case "origin"
                    state.CurrentStation = Num(f(1))
                    state.CurrentOffset = Num(f(2))
                    state.CurrentElevation = Num(f(3))
                Case "superelevation"
                    ' Fields are alignment name, segment type name and two numbers passed to
                    ' `SetCrossSlope` as given.
                    alignments(f(1)).SetCrossSlope([Enum].Parse(Of SuperelevationCrossSegmentType)(f(2)), Num(f(3)), Num(f(4)))
                Case "mark"
                    ' Fields are station, offset, elevation, then the mark's name.
                    state.ParamsPoint.Add(Rest(f, 4)).SetPoint(Num(f(1)), Num(f(2)), Num(f(3)))
                Case "offsettarget"
                    ' The alignment name comes first and the target's name follows.
                    state.ParamsOffsetTarget.Add(Rest(f, 2), New WidthOffsetTarget With {.AlignmentId = alignments(f(1)).ObjectId})
                Case "elevationtarget"
                    Dim target As New SlopeElevationTarget()
                    For Each pair As String In f(1).Split(","c)
                        ' The profile is given as station:elevation pairs joined by commas, for
                        ' example "0:100,50:101".
                        target.Profile(Num(pair.Split(":"c)(0))) = Num(pair.Split(":"c)(1))
                    Next
                    state.ParamsElevationTarget.Add(Rest(f, 2), target)
                Case "surface"
                    Dim surface As New Surface With {.Z0 = Num(f(1)), .GradeX = Num(f(2)), .GradeY = Num(f(3))}
                    ' The surface parameter holds what `db.Add` returns for the new surface.
                    state.ParamsSurface.Add(Rest(f, 4), db.Add(surface))
                Case "long", "double", "string"
                    values.Add(f)
            End Select
        Next
        subassembly.GetLogicalNames()
        ' Logical names and inputs with their defaults are declared before any user value is
        ' applied.
        subassembly.GetInputParameters()
        ' The values the user gave replace the declared defaults.
        For Each f As String() In values
            Select Case f(0)
                ' The value comes before the name, for example "double 3.5 Lane Width".
                Case "long" : state.ParamsLong.Add(Rest(f, 2), CLng(f(1)))
                Case "double" : state.ParamsDouble.Add(Rest(f, 2), Num(f(1)))
                Case "string" : state.ParamsString.Add(Rest(f, 2), f(1))
            End Select
        Next
        ' Outputs are declared before `Draw` computes the geometry.
        subassembly.GetOutputParameters()
        subassembly.Draw()
        Return state
    End Function

    Public Sub Report()
        Dim state As CorridorState = CorridorState.Current
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        For i As Integer = 0 To state.Points.Count - 1
            ' Points are numbered from 1 in the order they were added.
            Console.WriteLine(String.Format(ci, "point {0}: offset {1:0.####} elevation {2:0.####} codes {3}", i + 1, state.Points(i).Offset, state.Points(i).Elevation, state.Points(i).Codes))
        Next
        For i As Integer = 0 To state.Links.Count - 1
            ' A link's ends are shown as 1-based point numbers. A point not in the list would show
            ' as 0.
            Dim ends As IEnumerable(Of Integer) = state.Links(i).Points.Select(Function(p) state.Points.IndexOf(p) + 1)
            Console.WriteLine("link {0}: points {1} codes {2}", i + 1, String.Join("-", ends), state.Links(i).Codes)
        Next
        For i As Integer = 0 To state.Shapes.Count - 1
            ' Shapes list their links by 1-based link number.
            Dim links As IEnumerable(Of Integer) = state.Shapes(i).Links.Select(Function(l) state.Links.IndexOf(l) + 1)
            Console.WriteLine("shape {0}: links {1} codes {2}", i + 1, String.Join(",", links), state.Shapes(i).Codes)
        Next
        ' Only parameters with output access are reported.
        For Each param As ParamDouble In state.ParamsDouble.Items.Where(Function(p) p.Access = ParamAccessType.Output)
            Console.WriteLine(String.Format(ci, "output {0} = {1:0.####}", param.Name, param.Value))
        Next
        For Each mark As ParamPoint In state.ParamsPoint.Items
            Console.WriteLine(String.Format(ci, "marked {0}: {1:0.####}, {2:0.####}, {3:0.####}", mark.Name, mark.Value.Station, mark.Value.Offset, mark.Value.Elevation))
        Next
        For Each record As CorridorRecord In state.Records
            ' Each record is shown as a warning or an error with its name and source.
            Console.WriteLine("{0} {1} on {2} in {3}", If(record.IsWarning, "warning", "error"), record.Error, record.Name, record.Source)
        Next
    End Sub

End Module
