' Does the host program's part: builds the drawing named in an input file, makes the network
' state current and calls the rule's public entry points as the host does.
Public Module Host

    ''' <summary>
    ''' Named drawing objects from the input file, keyed by the name given on each line, with the
    ''' surface always under "surface". `Load` clears it, `Report` walks it, and the tests read
    ''' parts back from it by name.
    ''' </summary>
    Public ReadOnly Parts As New Dictionary(Of String, DBObject)

    Public Sub Main(ByVal args As String())
        ' args(0) is the path of the input file, and each line of it is one record.
        Dim rule As RuleTemplate = Load(IO.File.ReadAllLines(args(0)))
        ' `Report` reads the state `Load` made current, so it must run after the rule.
        RunRule(rule)
        Report()
    End Sub

    Private Function Num(ByVal text As String) As Double
        ' Parsing with the invariant culture reads "97.6" the same whatever the machine's locale
        ' is.
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    ' A key of digits is a rule resource id, any other key is the parameter's own name.
    Private Function Key(ByVal state As PipeNetworkState, ByVal text As String) As String
        ' For example, "131" becomes the resource string the state returns for it, while
        ' "OuterDiameterOrWidth" is kept as it stands.
        Return If(text.All(AddressOf Char.IsDigit), state.RuleResourceString(text), text)
    End Function

    Private Function Id(ByVal name As String) As ObjectId
        ' "-" gives a null id, for a pipe without a structure at that end. Any other name must
        ' have been declared on an earlier line, else the dictionary lookup throws.
        Return If(name = "-", ObjectId.Null, Parts(name).ObjectId)
    End Function

    Public Function Load(ByVal lines As String()) As RuleTemplate
        Dim db As New Database()
        ' The new database becomes the working database, so the transactions the rules start act
        ' on the parts added here.
        HostApplicationServices.WorkingDatabase = db
        ' Clearing keeps parts from an earlier `Load` out of this drawing and out of the report.
        Parts.Clear()
        Dim state As New PipeNetworkState()
        Dim rule As RuleTemplate = Nothing
        For Each line As String In lines
            ' Runs of spaces and tabs count as one separator.
            Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' Blank lines and "#" lines are skipped. A first word not listed below falls through
            ' the Select and is ignored.
            If f.Length = 0 OrElse f(0).StartsWith("#") Then Continue For
            Select Case f(0)
                Case "surface"
                    Parts("surface") = New Surface With {.Z0 = Num(f(1)), .GradeX = Num(f(2)), .GradeY = Num(f(3))}
                    db.Add(Parts("surface"))
                Case "structure"
                    ' Fields are name, part type name and an optional sump elevation that defaults
                    ' to 0. Declaring a name again replaces the dictionary entry, so later lines
                    ' refer to the newer structure.
                    Parts(f(1)) = New [Structure] With {.PartType = [Enum].Parse(Of PartType)(f(2)), .SumpElevation = If(f.Length > 3, Num(f(3)), 0.0)}
                    db.Add(Parts(f(1)))
                Case "setting"
                    ' A setting attaches to a structure declared earlier. The cast fails if the
                    ' name belongs to a pipe.
                    Dim s As [Structure] = CType(Parts(f(1)), [Structure])
                    ' "long" goes to the integer parameters and any other word to the double ones.
                    If f(2) = "long" Then s.ParamsLong.Add(Key(state, f(3)), CLng(f(4))) Else s.ParamsDouble.Add(Key(state, f(3)), Num(f(4)))
                Case "pipe"
                    ' Fields are name, start structure, end structure, start x y z, end x y z,
                    ' outer size, wall thickness, flow direction and an optional reference surface
                    ' name, usually "surface".
                    Parts(f(1)) = New Pipe With {.StartStructureId = Id(f(2)), .EndStructureId = Id(f(3)),
                        .StartPoint = New Point3d(Num(f(4)), Num(f(5)), Num(f(6))), .EndPoint = New Point3d(Num(f(7)), Num(f(8)), Num(f(9))),
                        .OuterDiameterOrWidth = Num(f(10)), .WallThickness = Num(f(11)), .FlowDirection = [Enum].Parse(Of FlowDirectionType)(f(12)),
                        .RefSurfaceId = If(f.Length > 13, Id(f(13)), ObjectId.Null)}
                    db.Add(Parts(f(1)))
                Case "current"
                    ' "pipe" sets the current pipe. Any other word sets the current structure.
                    If f(1) = "pipe" Then state.CurrentPipeId = Id(f(2)) Else state.CurrentStructureId = Id(f(2))
                Case "layout"
                    state.IsInLayoutMode = (f(1) = "yes")
                    ' The second field is the elevation carried over from the previous pipe.
                    state.LastPipeElevation = Num(f(2))
                Case "rule"
                    ' The class is looked up by name in the PipeNetworkRule namespace of the rule
                    ' assembly. A later "rule" line replaces an earlier one.
                    rule = CType(Activator.CreateInstance(GetType(RuleTemplate).Assembly.GetType("PipeNetworkRule." & f(1))), RuleTemplate)
                Case "long"
                    state.ParamsLong.Add(Key(state, f(1)), CLng(f(2)))
                Case "double"
                    state.ParamsDouble.Add(Key(state, f(1)), Num(f(2)))
            End Select
        Next
        ' The state is published only after every line is read, so the rule sees the complete
        ' input.
        PipeNetworkState.Current = state
        ' This is Nothing when no "rule" line was given.
        Return rule
    End Function

    Public Sub RunRule(ByVal rule As RuleTemplate)
        ' These are the entry points in the host's order: inputs, placement, validation, then
        ' outputs.
        rule.GetInputParameters()
        rule.ApplyRule()
        rule.ValidateRule()
        rule.GetOutputParameters()
    End Sub

    Public Sub Report()
        Dim state As PipeNetworkState = PipeNetworkState.Current
        For Each part As KeyValuePair(Of String, DBObject) In Parts
            If TypeOf part.Value Is Pipe Then
                Dim p As Pipe = CType(part.Value, Pipe)
                ' Values are written to four decimals with invariant formatting.
                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "pipe {0}: start {1:0.####} end {2:0.####}", part.Key, p.StartPoint.Z, p.EndPoint.Z))
            ElseIf TypeOf part.Value Is [Structure] Then
                Dim s As [Structure] = CType(part.Value, [Structure])
                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "structure {0}: sump depth {1:0.####} sump elevation {2:0.####}", part.Key, s.SumpDepth, s.SumpElevation))
            End If
        Next
        For Each item As ParamDouble In state.ParamsDouble.Items
            Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} = {1:0.####}", item.Name, item.Value))
        Next
        For Each item As ParamLong In state.ParamsLong.Items
            Console.WriteLine("{0} = {1}", item.Name, item.Value)
        Next
        ' The messages are keyed by parameter name.
        For Each item As KeyValuePair(Of String, String) In state.ErrorMessages
            Console.WriteLine("message on {0}: {1}", item.Key, item.Value)
        Next
    End Sub

End Module
