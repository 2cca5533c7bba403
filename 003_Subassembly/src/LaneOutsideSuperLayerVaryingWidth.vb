Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Draws one outside travel lane from the insertion point out to the lane width as ten stacked
''' layers. Each layer is a shape closed by four links. Layers 2 to 10 can match the layer
''' above, reset to the lane width, or extend inside and/or outside along the cross slope.
''' </summary>
Public Class LaneOutsideSuperLayerVaryingWidth
    Inherits SATemplate

    ''' <summary>
    ''' Stored as Long parameters 0 to 3 under each PaveNWidthSpecification. 0 is the default
    ''' and makes a layer copy the bottom of the layer above.
    ''' </summary>
    Private Enum WidthSpecificationTypes As Integer
        ''' <summary>
        ''' A layer with this value takes its top corners straight from the bottom corners of the
        ''' layer above. Its footprint, including any widening made higher in the stack, therefore
        ''' carries down unchanged.
        ''' </summary>
        kMatchHigherPavementLayer = 0
        ''' <summary>
        ''' Places the layer's top from the insertion point out to the full lane width, at the
        ''' summed depth of every layer above. Any inside or outside extension made by upper layers
        ''' is dropped.
        ''' </summary>
        kWidth = 1
        ''' <summary>
        ''' Starts from the bottom corners of the layer above. Pushes the inside edge inward and the
        ''' outside edge outward along the cross slope, using that layer's two extended widths.
        ''' </summary>
        kInsideOffsetOutsideOffset = 2
        ''' <summary>
        ''' Pushes only the inside edge inward along the cross slope. The outside corner stays
        ''' directly under the layer above.
        ''' </summary>
        kInsideOffsetWidth = 3
    End Enum

    ''' <summary>
    ''' These constants are both the registered defaults and the fallbacks used when a read
    ''' fails or a negative value is rejected.
    ''' </summary>
    Const SideDefault = 0
    ''' <summary>
    ''' Besides being the input default, this value seeds the "Lane Width" output registration and
    ''' replaces a negative LaneWidth in DrawImplement.
    ''' </summary>
    Const LaneWidthDefault As Double = 12
    ''' <summary>
    ''' A negative slope puts the outside edge below the insertion point. With the default width of
    ''' 12, the edge sits 0.24 lower. Under the version check in DrawImplement, the slope read is
    ''' divided by 100 before it is used.
    ''' </summary>
    Const DefaultSlopeDefault = -0.02
    Const Pave1NameDefault As String = "BC"
    ''' <summary>
    ''' With every depth at 0.083 and all layers matching the one above, the full ten-layer stack is
    ''' 0.83 deep at every offset across the lane.
    ''' </summary>
    Const Pave1DepthDefault As Double = 0.083
    Const Pave2NameDefault As String = "WMM"
    Const Pave2DepthDefault As Double = 0.083
    ''' <summary>
    ''' 0 equals kMatchHigherPavementLayer. By default, layers 2 to 10 all copy layer 1's footprint,
    ''' so the whole stack is 12 wide.
    ''' </summary>
    Const Pave2WidthSpecificationDefault = 0
    ''' <summary>
    ''' Extended widths are read for every layer. They change geometry only when that layer's
    ''' specification is 2 or 3 (inside edge) or 2 (outside edge).
    ''' </summary>
    Const Pave2InsideExtendedWidthDefault = 0
    Const Pave2OutsideExtendedWidthDefault = 0
    Const Pave3NameDefault As String = "WMM"
    Const Pave3DepthDefault As Double = 0.083
    Const Pave3WidthSpecificationDefault = 0
    Const Pave3InsideExtendedWidthDefault = 0
    Const Pave3OutsideExtendedWidthDefault = 0
    Const Pave4NameDefault As String = "WMM"
    Const Pave4DepthDefault As Double = 0.083
    Const Pave4WidthSpecificationDefault = 0
    Const Pave4InsideExtendedWidthDefault = 0
    Const Pave4OutsideExtendedWidthDefault = 0
    Const Pave5NameDefault As String = "WMM"
    Const Pave5DepthDefault As Double = 0.083
    Const Pave5WidthSpecificationDefault = 0
    Const Pave5InsideExtendedWidthDefault = 0
    Const Pave5OutsideExtendedWidthDefault = 0
    Const Pave6NameDefault As String = "SUBBASE"
    Const Pave6DepthDefault As Double = 0.083
    Const Pave6WidthSpecificationDefault = 0
    Const Pave6InsideExtendedWidthDefault = 0
    Const Pave6OutsideExtendedWidthDefault = 0
    Const Pave7NameDefault As String = "SUBBASE"
    Const Pave7DepthDefault As Double = 0.083
    Const Pave7WidthSpecificationDefault = 0
    Const Pave7InsideExtendedWidthDefault = 0
    Const Pave7OutsideExtendedWidthDefault = 0
    Const Pave8NameDefault As String = ""
    Const Pave8DepthDefault As Double = 0.083
    Const Pave8WidthSpecificationDefault = 0
    Const Pave8InsideExtendedWidthDefault = 0
    Const Pave8OutsideExtendedWidthDefault = 0
    Const Pave9NameDefault As String = ""
    Const Pave9DepthDefault As Double = 0.083
    Const Pave9WidthSpecificationDefault = 0
    Const Pave9InsideExtendedWidthDefault = 0
    Const Pave9OutsideExtendedWidthDefault = 0
    Const Pave10NameDefault As String = ""
    Const Pave10DepthDefault As Double = 0.083
    Const Pave10WidthSpecificationDefault = 0
    Const Pave10InsideExtendedWidthDefault = 0
    Const Pave10OutsideExtendedWidthDefault = 0
    ''' <summary>
    ''' Only a stored value of exactly 1 adds the crown codes in DrawImplement, so this 0 default
    ''' leaves them off.
    ''' </summary>
    Const CrownPtOnInside = 0

    ''' <summary>
    ''' VB array bounds are inclusive, so arrays sized with these run from 0 to 40 (or 10).
    ''' Index 0 is left empty so that indices match point, link and shape numbers.
    ''' </summary>
    Const SumOfPoints = 40
    ''' <summary>
    ''' Each layer gets its own four links: top, inside edge, outside edge and bottom. The bottom of
    ''' one layer and the top of the next are separate links even where their end points coincide,
    ''' so ten layers need 40.
    ''' </summary>
    Const SumOfLinks = 40
    ''' <summary>
    ''' One shape per layer, indexed 1 to 10 from the surface down, in the same order as the layers.
    ''' </summary>
    Const SumOfShapes = 10

    ''' <summary>
    ''' The class keeps no fields. Every override works only on the CorridorState it is handed, so
    ''' all per-station state lives in locals of DrawImplement.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Registers the two targets DrawImplement looks up: "LaneWidth" as an offset target and
    ''' "Outside Elevation" as an elevation target. The names must match those lookups exactly.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        ' The base registration runs first, and the two targets are added after it.
        MyBase.GetLogicalNamesImplement(corridorState)

        ' Both targets are registered here in the Long collection, while DrawImplement reads them
        ' back by the same names from the offset-target and elevation-target collections. The
        ' Double input named "LaneWidth" lives in a separate collection from this target of the
        ' same name.
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim param As IParam
        param = ParamsLong.Add("LaneWidth", 4)
        param.DisplayName = "10990"

        param = ParamsLong.Add("Outside Elevation", 5)
        param.DisplayName = "10991"
    End Sub

    ''' <summary>
    ''' Names here must match the reads and the write-back in DrawImplement. Layer 1 has no
    ''' width specification because it is the lane surface itself.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        ' Base inputs are added first. Each Add below sets the value a new instance starts with,
        ' and DrawImplement reads every one of these names back and adds it again at the end.
        MyBase.GetInputParametersImplement(corridorState)

        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDoub As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As ParamStringCollection = corridorState.ParamsString

        ' DrawImplement treats 1 as left and every other value as right, so the 0 default draws to
        ' the right.
        ParamsLong.Add("Side", SideDefault)
        ' The stored name is spelled "CrownPointonInside". The read in DrawImplement and the
        ' write-back use the same spelling and must stay in step with it.
        ParamsLong.Add("CrownPointonInside", CrownPtOnInside)
        ' A negative value is rejected in DrawImplement. Outside Layout mode, a bound width target
        ' can replace this value before any geometry is built.
        ParamsDoub.Add("LaneWidth", LaneWidthDefault)
        ' Stored as a grade, such as -0.02. Outside Layout mode, a superelevation slope or an
        ' outside elevation target can replace it.
        ParamsDoub.Add("DefaultSlope", DefaultSlopeDefault)

        'input parameters
        ParamsString.Add("Pave1Name", Pave1NameDefault)
        ' Layer 1's depth sets the drop from the lane surface to points 30 and 31. It is also part
        ' of the summed depth that every kWidth layer below uses.
        ParamsDoub.Add("Pave1Depth", Pave1DepthDefault)
        ParamsString.Add("Pave2Name", Pave2NameDefault)
        ParamsDoub.Add("Pave2Depth", Pave2DepthDefault)
        ' Stored as a Long and compared directly with WidthSpecificationTypes in DrawImplement.
        ' Only 0 to 3 select a branch there.
        ParamsLong.Add("Pave2WidthSpecification", Pave2WidthSpecificationDefault)
        ' Used only when Pave2WidthSpecification is 2 or 3. DrawImplement replaces a negative
        ' value with 0.
        ParamsDoub.Add("Pave2InsideExtendedWidth", Pave2InsideExtendedWidthDefault)
        ' Used only when Pave2WidthSpecification is 2.
        ParamsDoub.Add("Pave2OutsideExtendedWidth", Pave2OutsideExtendedWidthDefault)
        ParamsString.Add("Pave3Name", Pave3NameDefault)
        ParamsDoub.Add("Pave3Depth", Pave3DepthDefault)
        ParamsLong.Add("Pave3WidthSpecification", Pave3WidthSpecificationDefault)
        ParamsDoub.Add("Pave3InsideExtendedWidth", Pave3InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave3OutsideExtendedWidth", Pave3OutsideExtendedWidthDefault)
        ParamsString.Add("Pave4Name", Pave4NameDefault)
        ParamsDoub.Add("Pave4Depth", Pave4DepthDefault)
        ParamsLong.Add("Pave4WidthSpecification", Pave4WidthSpecificationDefault)
        ParamsDoub.Add("Pave4InsideExtendedWidth", Pave4InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave4OutsideExtendedWidth", Pave4OutsideExtendedWidthDefault)
        ParamsString.Add("Pave5Name", Pave5NameDefault)
        ParamsDoub.Add("Pave5Depth", Pave5DepthDefault)
        ParamsLong.Add("Pave5WidthSpecification", Pave5WidthSpecificationDefault)
        ParamsDoub.Add("Pave5InsideExtendedWidth", Pave5InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave5OutsideExtendedWidth", Pave5OutsideExtendedWidthDefault)
        ParamsString.Add("Pave6Name", Pave6NameDefault)
        ParamsDoub.Add("Pave6Depth", Pave6DepthDefault)
        ParamsLong.Add("Pave6WidthSpecification", Pave6WidthSpecificationDefault)
        ParamsDoub.Add("Pave6InsideExtendedWidth", Pave6InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave6OutsideExtendedWidth", Pave6OutsideExtendedWidthDefault)
        ParamsString.Add("Pave7Name", Pave7NameDefault)
        ParamsDoub.Add("Pave7Depth", Pave7DepthDefault)
        ParamsLong.Add("Pave7WidthSpecification", Pave7WidthSpecificationDefault)
        ParamsDoub.Add("Pave7InsideExtendedWidth", Pave7InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave7OutsideExtendedWidth", Pave7OutsideExtendedWidthDefault)
        ParamsString.Add("Pave8Name", Pave8NameDefault)
        ParamsDoub.Add("Pave8Depth", Pave8DepthDefault)
        ParamsLong.Add("Pave8WidthSpecification", Pave8WidthSpecificationDefault)
        ParamsDoub.Add("Pave8InsideExtendedWidth", Pave8InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave8OutsideExtendedWidth", Pave8OutsideExtendedWidthDefault)
        ParamsString.Add("Pave9Name", Pave9NameDefault)
        ParamsDoub.Add("Pave9Depth", Pave9DepthDefault)
        ParamsLong.Add("Pave9WidthSpecification", Pave9WidthSpecificationDefault)
        ParamsDoub.Add("Pave9InsideExtendedWidth", Pave9InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave9OutsideExtendedWidth", Pave9OutsideExtendedWidthDefault)
        ' Layer 10's depth is also the drop to the last two points of the stack, 28 and 29, whose
        ' link carries the datum code.
        ParamsString.Add("Pave10Name", Pave10NameDefault)
        ParamsDoub.Add("Pave10Depth", Pave10DepthDefault)
        ParamsLong.Add("Pave10WidthSpecification", Pave10WidthSpecificationDefault)
        ParamsDoub.Add("Pave10InsideExtendedWidth", Pave10InsideExtendedWidthDefault)
        ParamsDoub.Add("Pave10OutsideExtendedWidth", Pave10OutsideExtendedWidthDefault)
    End Sub

    ''' <summary>
    ''' "Lane Width" and "Lane Slope", with spaces, are outputs separate from the inputs
    ''' "LaneWidth" and "DefaultSlope". DrawImplement adds them again with the computed values.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        ' Base outputs are registered before these two.
        MyBase.GetOutputParametersImplement(corridorState)

        Dim ParamsDoub As ParamDoubleCollection = corridorState.ParamsDouble
        Dim param As IParam

        ' Registered with the default width so the output exists before any draw. DrawImplement
        ' adds it again with the width actually drawn.
        param = ParamsDoub.Add("Lane Width", LaneWidthDefault)
        param.DisplayName = "11313"
        If param IsNot Nothing Then
            ' Marking the parameter as Output keeps it apart from the inputs of the same meaning
            ' registered in GetInputParametersImplement.
            param.Access = ParamAccessType.Output
        End If

        ' Seeded with the default slope. DrawImplement replaces it with the slope chosen after the
        ' superelevation and elevation-target steps.
        param = ParamsDoub.Add("Lane Slope", DefaultSlopeDefault)
        param.DisplayName = "10980"
        If param IsNot Nothing Then
            param.Access = ParamAccessType.Output
        End If
    End Sub

    ''' <summary>
    ''' Inputs are read and checked, then the width target is applied, then the slope. Outputs
    ''' are published, geometry is computed and added, and inputs are written back last.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        ' Used only to open the alignment for read outside Layout mode. In Layout mode no object
        ' is opened through it.
        Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager
        ' Width targets are looked up here by the logical name registered in
        ' GetLogicalNamesImplement. If the two names differ, the width target never binds.
        Dim ParamsWidthTarget As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        ' Holds the "Outside Elevation" target, which can override the cross slope once the width
        ' is final.
        Dim ParamsSlopeElevTarget As ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDoub As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As ParamStringCollection = corridorState.ParamsString

        ' A Long, to match the Long collection it is read from. 1 selects the left side, and any
        ' other value the right.
        Dim SubassemblySide As Long      'side variable  (0=right, 1=left) 
        ' Each read falls back to its default when the parameter cannot be read, so drawing
        ' goes on with defaults.
        Try                             'get the  subassembly input parameters
            SubassemblySide = ParamsLong.Value("Side")
        Catch
            ' The fallback of 0 draws the lane on the right.
            SubassemblySide = 0
        End Try

        ' Any Side value other than 1 is drawn as the right side.
        Dim SideSign As Double = 1.0        'side variable to handle mirroring about the crownline (1=Right, -1=Left) 
        If SubassemblySide = 1 Then SideSign = -1.0

        Dim dblLaneWidth As Double
        Try
            ' Zero passes the later negative check. A width target may replace this value before
            ' any geometry is built.
            dblLaneWidth = ParamsDoub.Value("LaneWidth")
        Catch
            dblLaneWidth = LaneWidthDefault
        End Try
        Dim dblDefaultSlope As Double
        Try
            ' This value, after any division by 100 below, is both the slope used when no other
            ' source applies and the value written back at the end.
            dblDefaultSlope = ParamsDoub.Value("DefaultSlope")
        Catch
            dblDefaultSlope = DefaultSlopeDefault
        End Try

        'input parameters
        Dim strPave1Name As String
        Try
            ' Layer names are carried through and written back as read. The geometry below is
            ' built from depths, specifications and extended widths only.
            strPave1Name = ParamsString.Value("Pave1Name")
        Catch
            strPave1Name = Pave1NameDefault
        End Try
        Dim dblPave1Depth As Double
        Try
            ' Layer 1 has no specification or extended widths. Its top always runs from the
            ' insertion point out to the lane width.
            dblPave1Depth = ParamsDoub.Value("Pave1Depth")
        Catch
            dblPave1Depth = Pave1DepthDefault
        End Try

        Dim strPave2Name As String
        Try
            strPave2Name = ParamsString.Value("Pave2Name")
        Catch
            strPave2Name = Pave2NameDefault
        End Try
        Dim dblPave2Depth As Double
        Try
            dblPave2Depth = ParamsDoub.Value("Pave2Depth")
        Catch
            dblPave2Depth = Pave2DepthDefault
        End Try
        Dim lngPave2WidthSpecification As Long
        Try
            ' Any Long is accepted here. Values outside 0 to 3 are neither rejected nor reported.
            lngPave2WidthSpecification = ParamsLong.Value("Pave2WidthSpecification")
        Catch
            lngPave2WidthSpecification = Pave2WidthSpecificationDefault
        End Try
        Dim dblPave2InsideExtendedWidth As Double
        Try
            ' Read even when the specification does not use it, so it is still checked for a
            ' negative value and written back.
            dblPave2InsideExtendedWidth = ParamsDoub.Value("Pave2InsideExtendedWidth")
        Catch
            dblPave2InsideExtendedWidth = Pave2InsideExtendedWidthDefault
        End Try
        Dim dblPave2OutsideExtendedWidth As Double
        Try
            dblPave2OutsideExtendedWidth = ParamsDoub.Value("Pave2OutsideExtendedWidth")
        Catch
            dblPave2OutsideExtendedWidth = Pave2OutsideExtendedWidthDefault
        End Try

        Dim strPave3Name As String
        Try
            strPave3Name = ParamsString.Value("Pave3Name")
        Catch
            strPave3Name = Pave3NameDefault
        End Try
        Dim dblPave3Depth As Double
        Try
            dblPave3Depth = ParamsDoub.Value("Pave3Depth")
        Catch
            dblPave3Depth = Pave3DepthDefault
        End Try
        Dim lngPave3WidthSpecification As Long
        Try
            lngPave3WidthSpecification = ParamsLong.Value("Pave3WidthSpecification")
        Catch
            lngPave3WidthSpecification = Pave3WidthSpecificationDefault
        End Try
        Dim dblPave3InsideExtendedWidth As Double
        Try
            dblPave3InsideExtendedWidth = ParamsDoub.Value("Pave3InsideExtendedWidth")
        Catch
            dblPave3InsideExtendedWidth = Pave3InsideExtendedWidthDefault
        End Try
        Dim dblPave3OutsideExtendedWidth As Double
        Try
            dblPave3OutsideExtendedWidth = ParamsDoub.Value("Pave3OutsideExtendedWidth")
        Catch
            dblPave3OutsideExtendedWidth = Pave3OutsideExtendedWidthDefault
        End Try

        Dim strPave4Name As String
        Try
            strPave4Name = ParamsString.Value("Pave4Name")
        Catch
            strPave4Name = Pave4NameDefault
        End Try
        Dim dblPave4Depth As Double
        Try
            dblPave4Depth = ParamsDoub.Value("Pave4Depth")
        Catch
            dblPave4Depth = Pave4DepthDefault
        End Try
        Dim lngPave4WidthSpecification As Long
        Try
            lngPave4WidthSpecification = ParamsLong.Value("Pave4WidthSpecification")
        Catch
            lngPave4WidthSpecification = Pave4WidthSpecificationDefault
        End Try
        Dim dblPave4InsideExtendedWidth As Double
        Try
            dblPave4InsideExtendedWidth = ParamsDoub.Value("Pave4InsideExtendedWidth")
        Catch
            dblPave4InsideExtendedWidth = Pave4InsideExtendedWidthDefault
        End Try
        Dim dblPave4OutsideExtendedWidth As Double
        Try
            dblPave4OutsideExtendedWidth = ParamsDoub.Value("Pave4OutsideExtendedWidth")
        Catch
            dblPave4OutsideExtendedWidth = Pave4OutsideExtendedWidthDefault
        End Try

        Dim strPave5Name As String
        Try
            strPave5Name = ParamsString.Value("Pave5Name")
        Catch
            strPave5Name = Pave5NameDefault
        End Try
        Dim dblPave5Depth As Double
        Try
            dblPave5Depth = ParamsDoub.Value("Pave5Depth")
        Catch
            dblPave5Depth = Pave5DepthDefault
        End Try
        Dim lngPave5WidthSpecification As Long
        Try
            lngPave5WidthSpecification = ParamsLong.Value("Pave5WidthSpecification")
        Catch
            lngPave5WidthSpecification = Pave5WidthSpecificationDefault
        End Try
        Dim dblPave5InsideExtendedWidth As Double
        Try
            dblPave5InsideExtendedWidth = ParamsDoub.Value("Pave5InsideExtendedWidth")
        Catch
            dblPave5InsideExtendedWidth = Pave5InsideExtendedWidthDefault
        End Try
        Dim dblPave5OutsideExtendedWidth As Double
        Try
            dblPave5OutsideExtendedWidth = ParamsDoub.Value("Pave5OutsideExtendedWidth")
        Catch
            dblPave5OutsideExtendedWidth = Pave5OutsideExtendedWidthDefault
        End Try

        Dim strPave6Name As String
        Try
            strPave6Name = ParamsString.Value("Pave6Name")
        Catch
            strPave6Name = Pave6NameDefault
        End Try
        Dim dblPave6Depth As Double
        Try
            dblPave6Depth = ParamsDoub.Value("Pave6Depth")
        Catch
            dblPave6Depth = Pave6DepthDefault
        End Try
        Dim lngPave6WidthSpecification As Long
        Try
            lngPave6WidthSpecification = ParamsLong.Value("Pave6WidthSpecification")
        Catch
            lngPave6WidthSpecification = Pave6WidthSpecificationDefault
        End Try
        Dim dblPave6InsideExtendedWidth As Double
        Try
            dblPave6InsideExtendedWidth = ParamsDoub.Value("Pave6InsideExtendedWidth")
        Catch
            dblPave6InsideExtendedWidth = Pave6InsideExtendedWidthDefault
        End Try
        Dim dblPave6OutsideExtendedWidth As Double
        Try
            dblPave6OutsideExtendedWidth = ParamsDoub.Value("Pave6OutsideExtendedWidth")
        Catch
            dblPave6OutsideExtendedWidth = Pave6OutsideExtendedWidthDefault
        End Try
        Dim strPave7Name As String
        Try
            strPave7Name = ParamsString.Value("Pave7Name")
        Catch
            strPave7Name = Pave7NameDefault
        End Try
        Dim dblPave7Depth As Double
        Try
            dblPave7Depth = ParamsDoub.Value("Pave7Depth")
        Catch
            dblPave7Depth = Pave7DepthDefault
        End Try
        Dim lngPave7WidthSpecification As Long
        Try
            lngPave7WidthSpecification = ParamsLong.Value("Pave7WidthSpecification")
        Catch
            lngPave7WidthSpecification = Pave7WidthSpecificationDefault
        End Try
        Dim dblPave7InsideExtendedWidth As Double
        Try
            dblPave7InsideExtendedWidth = ParamsDoub.Value("Pave7InsideExtendedWidth")
        Catch
            dblPave7InsideExtendedWidth = Pave7InsideExtendedWidthDefault
        End Try
        Dim dblPave7OutsideExtendedWidth As Double
        Try
            dblPave7OutsideExtendedWidth = ParamsDoub.Value("Pave7OutsideExtendedWidth")
        Catch
            dblPave7OutsideExtendedWidth = Pave7OutsideExtendedWidthDefault
        End Try
        Dim strPave8Name As String
        Try
            strPave8Name = ParamsString.Value("Pave8Name")
        Catch
            strPave8Name = Pave8NameDefault
        End Try
        Dim dblPave8Depth As Double
        Try
            dblPave8Depth = ParamsDoub.Value("Pave8Depth")
        Catch
            dblPave8Depth = Pave8DepthDefault
        End Try
        Dim lngPave8WidthSpecification As Long
        Try
            lngPave8WidthSpecification = ParamsLong.Value("Pave8WidthSpecification")
        Catch
            lngPave8WidthSpecification = Pave8WidthSpecificationDefault
        End Try
        Dim dblPave8InsideExtendedWidth As Double
        Try
            dblPave8InsideExtendedWidth = ParamsDoub.Value("Pave8InsideExtendedWidth")
        Catch
            dblPave8InsideExtendedWidth = Pave8InsideExtendedWidthDefault
        End Try
        Dim dblPave8OutsideExtendedWidth As Double
        Try
            dblPave8OutsideExtendedWidth = ParamsDoub.Value("Pave8OutsideExtendedWidth")
        Catch
            dblPave8OutsideExtendedWidth = Pave8OutsideExtendedWidthDefault
        End Try
        Dim strPave9Name As String
        Try
            strPave9Name = ParamsString.Value("Pave9Name")
        Catch
            strPave9Name = Pave9NameDefault
        End Try
        Dim dblPave9Depth As Double
        Try
            dblPave9Depth = ParamsDoub.Value("Pave9Depth")
        Catch
            dblPave9Depth = Pave9DepthDefault
        End Try
        Dim lngPave9WidthSpecification As Long
        Try
            lngPave9WidthSpecification = ParamsLong.Value("Pave9WidthSpecification")
        Catch
            lngPave9WidthSpecification = Pave9WidthSpecificationDefault
        End Try
        Dim dblPave9InsideExtendedWidth As Double
        Try
            dblPave9InsideExtendedWidth = ParamsDoub.Value("Pave9InsideExtendedWidth")
        Catch
            dblPave9InsideExtendedWidth = Pave9InsideExtendedWidthDefault
        End Try
        Dim dblPave9OutsideExtendedWidth As Double
        Try
            dblPave9OutsideExtendedWidth = ParamsDoub.Value("Pave9OutsideExtendedWidth")
        Catch
            dblPave9OutsideExtendedWidth = Pave9OutsideExtendedWidthDefault
        End Try
        Dim strPave10Name As String
        Try
            strPave10Name = ParamsString.Value("Pave10Name")
        Catch
            strPave10Name = Pave10NameDefault
        End Try
        Dim dblPave10Depth As Double
        Try
            dblPave10Depth = ParamsDoub.Value("Pave10Depth")
        Catch
            dblPave10Depth = Pave10DepthDefault
        End Try
        Dim lngPave10WidthSpecification As Long
        Try
            lngPave10WidthSpecification = ParamsLong.Value("Pave10WidthSpecification")
        Catch
            lngPave10WidthSpecification = Pave10WidthSpecificationDefault
        End Try
        Dim dblPave10InsideExtendedWidth As Double
        Try
            dblPave10InsideExtendedWidth = ParamsDoub.Value("Pave10InsideExtendedWidth")
        Catch
            dblPave10InsideExtendedWidth = Pave10InsideExtendedWidthDefault
        End Try
        Dim dblPave10OutsideExtendedWidth As Double
        Try
            dblPave10OutsideExtendedWidth = ParamsDoub.Value("Pave10OutsideExtendedWidth")
        Catch
            dblPave10OutsideExtendedWidth = Pave10OutsideExtendedWidthDefault
        End Try

        Dim lngCrownPtOnInside As Long
        Try
            ' The fallback is the constant 0, so a failed read leaves the crown codes off.
            lngCrownPtOnInside = ParamsLong.Value("CrownPointonInside")
        Catch
            lngCrownPtOnInside = CrownPtOnInside
        End Try

        ' When GetVersion returns the version named here, DefaultSlope is divided by 100: an entry
        ' of -2 becomes -0.02. The divided value is also what is written back, so the stored input
        ' changes after a draw.
        If Utilities.GetVersion(corridorState) = "R2005" Then
            dblDefaultSlope /= 100
        End If


        'error handling
        If dblLaneWidth < 0.0 Then
            ' A negative width is reported and replaced by the default of 12. Zero passes this
            ' check.
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "LaneWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblLaneWidth = LaneWidthDefault
        End If
        ' Negative depths and extended widths are reported and reset to their defaults. A zero
        ' depth is accepted and gives a layer whose top and bottom coincide.
        If dblPave1Depth < 0.0 Then
            ' All ten depths are checked before any geometry is built. Every depth used in the
            ' sums below is therefore zero or positive.
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave1Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave1Depth = Pave1DepthDefault
        End If
        If dblPave2Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave2Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave2Depth = Pave2DepthDefault
        End If
        ' Both extended widths follow this rule. A rejected value falls back to 0, which leaves
        ' that edge where the layer above put it.
        If dblPave2InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave2InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave2InsideExtendedWidth = Pave2InsideExtendedWidthDefault
        End If
        If dblPave2OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave2OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave2OutsideExtendedWidth = Pave2OutsideExtendedWidthDefault
        End If
        If dblPave3Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave3Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave3Depth = Pave3DepthDefault
        End If
        If dblPave3InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave3InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave3InsideExtendedWidth = Pave3InsideExtendedWidthDefault
        End If
        If dblPave3OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave3OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave3OutsideExtendedWidth = Pave3OutsideExtendedWidthDefault
        End If
        If dblPave4Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave4Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave4Depth = Pave4DepthDefault
        End If
        If dblPave4InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave4InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave4InsideExtendedWidth = Pave4InsideExtendedWidthDefault
        End If
        If dblPave4OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave4OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave4OutsideExtendedWidth = Pave4OutsideExtendedWidthDefault
        End If
        If dblPave5Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave5Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave5Depth = Pave5DepthDefault
        End If
        If dblPave5InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave5InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave5InsideExtendedWidth = Pave5InsideExtendedWidthDefault
        End If
        If dblPave5OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave5OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave5OutsideExtendedWidth = Pave5OutsideExtendedWidthDefault
        End If
        If dblPave6Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave6Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave6Depth = Pave6DepthDefault
        End If
        If dblPave6InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave6InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave6InsideExtendedWidth = Pave6InsideExtendedWidthDefault
        End If
        If dblPave6OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave6OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave6OutsideExtendedWidth = Pave6OutsideExtendedWidthDefault
        End If
        If dblPave7Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave7Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave7Depth = Pave7DepthDefault
        End If
        If dblPave7InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave7InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave7InsideExtendedWidth = Pave7InsideExtendedWidthDefault
        End If
        If dblPave7OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave7OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave7OutsideExtendedWidth = Pave7OutsideExtendedWidthDefault
        End If
        If dblPave8Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave8Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave8Depth = Pave8DepthDefault
        End If
        If dblPave8InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave8InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave8InsideExtendedWidth = Pave8InsideExtendedWidthDefault
        End If
        If dblPave8OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave8OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave8OutsideExtendedWidth = Pave8OutsideExtendedWidthDefault
        End If
        If dblPave9Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave9Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave9Depth = Pave9DepthDefault
        End If
        If dblPave9InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave9InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave9InsideExtendedWidth = Pave9InsideExtendedWidthDefault
        End If
        If dblPave9OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave9OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave9OutsideExtendedWidth = Pave9OutsideExtendedWidthDefault
        End If
        If dblPave10Depth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave10Depth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave10Depth = Pave10DepthDefault
        End If
        If dblPave10InsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave10InsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave10InsideExtendedWidth = Pave10InsideExtendedWidthDefault
        End If
        If dblPave10OutsideExtendedWidth < 0.0 Then
            Utilities.RecordError(corridorState, CorridorError.NegativeParameter, "Pave10OutsideExtendedWidth", "LaneOutsideSuperLayerVaryingWidth")
            dblPave10OutsideExtendedWidth = Pave10OutsideExtendedWidthDefault
        End If

        ' ExtraWidthExists stays True unless a width target is bound. False means the lane
        ' width is taken from the target.
        Dim ExtraWidthExists As Boolean = True
        ' Stays Nothing in Layout mode or when the lookup throws. It is read only when
        ' ExtraWidthExists is False.
        Dim oWidthTarget As WidthOffsetTarget = Nothing

        ' In Layout mode no targets are resolved, so the input width and the default slope are
        ' always used.
        If corridorState.Mode <> CorridorMode.Layout Then
            ' A target that cannot be read throws from Value. The exception is swallowed, no
            ' warning is recorded, and the input width stays in force.
            Try
                ' A bound width target sets ExtraWidthExists to False, which is what triggers
                ' the width recalculation below. If the lookup fails, the flag stays True.
                oWidthTarget = ParamsWidthTarget.Value("LaneWidth")
                ExtraWidthExists = False
            Catch
            End Try
        End If

        Try 'get the  subassembly input parameters
            SubassemblySide = ParamsLong.Value("Side")
        Catch
            SubassemblySide = 0
        End Try
        SideSign = 1.0 'side variable to handle mirroring about the crownline (1=Right, -1=Left)
        If SubassemblySide = 1 Then SideSign = -1.0

        ' Remains Nothing in Layout mode, where no cross-slope lookup runs.
        Dim oAlignment As Alignment = Nothing
        ' GetAlignmentAndOrigin fills this with the insertion point's station, offset and
        ' elevation. Every geometry value below is relative to it, and its station drives the
        ' target and superelevation lookups.
        Dim Origin As PointInMem = New PointInMem
        ' Filled by CalcAlignmentOffsetToThisAlignment. Only the offset is read afterwards.
        Dim dblTargetOffset As Double, dblTargetX As Double, dblTargetY As Double
        Dim AlignmentId As ObjectId
        ' AlignmentId comes back from this call and is used by the target lookups and the
        ' GetObject call below.
        Utilities.GetAlignmentAndOrigin(corridorState, AlignmentId, Origin)

        Dim dblCrossSlope As Double
        ' Becomes True only when the superelevation lookup succeeds, and is cleared again if an
        ' elevation target later replaces the slope. It decides whether the axis-of-rotation call
        ' at the end runs.
        Dim OverrideExists As Boolean = False
        ' Keeps the superelevation slope separately, because dblCrossSlope may be replaced by the
        ' elevation target.
        Dim dblXsectionSlope As Double = 0.0
        ' This initial value is read only when OverrideExists is True, and that happens only
        ' after one of the side-specific assignments below.
        Dim lngSegmentType As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.LeftOutLaneCrossSlope

        If corridorState.Mode <> CorridorMode.Layout Then
            ' The alignment is opened only outside Layout mode, where the superelevation
            ' lookup needs it.
            oAlignment = CType(tm.GetObject(AlignmentId, OpenMode.ForRead, False), Alignment)

            If ExtraWidthExists = False Then
                ' VB binds And tighter than Or, so the test below reads as (target inside the
                ' origin on the left) Or (target inside the origin on the right). The
                ' insertion point must lie on the inner side of the width target.
                If Utilities.CalcAlignmentOffsetToThisAlignment(AlignmentId, Origin.Station, oWidthTarget, Utilities.GetSide(CInt(SubassemblySide)), dblTargetOffset, dblTargetX, dblTargetY) = True Then
                    'Width target exists but insertion point is not within the width target limits
                    If dblTargetOffset > Origin.Offset And SubassemblySide = 1 Or dblTargetOffset < Origin.Offset And SubassemblySide = 0 Then
                        ' An error is recorded and the sub exits before any output parameter,
                        ' point, link or shape is added for this station.
                        Utilities.RecordError(corridorState, CorridorError.PointOutsideOfGeometryTarget, "Width alignment", "LaneOutsideSuperLayerVaryingWidth")
                        Exit Sub
                    Else
                        ' A target exactly at the insertion point means a zero width. The sub
                        ' exits without recording anything and draws nothing.
                        If dblTargetOffset = Origin.Offset Then 'the target is at the corridor insertion point
                            Exit Sub
                        End If
                        ' Example: an origin offset of 10 and a target offset of 22 on the
                        ' right give a lane 12 wide. On the left, -10 and -22 give the same
                        ' 12.
                        dblLaneWidth = Math.Abs(dblTargetOffset - Origin.Offset)
                    End If
                Else
                    ' When no offset can be found at this station, a warning is recorded and
                    ' the input or default LaneWidth is kept.
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Lane Width", "LaneOutsideSuperLayerVaryingWidth")
                End If
            End If

            ' The default is set before the lookup, so a failed lookup still leaves a usable
            ' slope.
            dblCrossSlope = dblDefaultSlope
            ' If the superelevation lookup fails, dblCrossSlope keeps the default and
            ' OverrideExists stays False. dblXsectionSlope keeps its own copy because an
            ' elevation target may overwrite dblCrossSlope next.
            Try
                ' Side 1 reads the left outside-lane superelevation, and every other Side reads
                ' the right. This matches the SideSign rule used for offsets.
                If SubassemblySide = 1 Then
                    dblCrossSlope = oAlignment.GetCrossSlopeAtStation(Origin.Station, SuperelevationCrossSegmentType.LeftOutLaneCrossSlope, True)
                    ' The segment type is stored so the axis-of-rotation call at the end names the
                    ' same segment the slope was read from.
                    lngSegmentType = SuperelevationCrossSegmentType.LeftOutLaneCrossSlope
                Else
                    dblCrossSlope = oAlignment.GetCrossSlopeAtStation(Origin.Station, SuperelevationCrossSegmentType.RightOutLaneCrossSlope, True)
                    lngSegmentType = SuperelevationCrossSegmentType.RightOutLaneCrossSlope
                End If
                ' Assigned only after the call returns, so when OverrideExists is True this always
                ' holds the superelevation value rather than the default.
                dblXsectionSlope = dblCrossSlope
                OverrideExists = True
            Catch
            End Try
        Else
            ' In Layout mode, neither superelevation nor the elevation target is consulted.
            dblCrossSlope = dblDefaultSlope
        End If

        Dim ElevationTarget As SlopeElevationTarget = Nothing
        If corridorState.Mode <> CorridorMode.Layout Then
            Try
                ' If the target cannot be found, ElevationTarget stays Nothing and the override is
                ' skipped with no warning. The warning below is recorded only when a found target
                ' cannot give an elevation.
                ElevationTarget = ParamsSlopeElevTarget.Value("Outside Elevation")
            Catch
                ElevationTarget = Nothing
            End Try
            If ElevationTarget IsNot Nothing Then
                Try
                    ' Example: an origin elevation of 100.00, a target elevation of 100.30 and
                    ' a width of 12 give a slope of 0.025. This runs after the width target so
                    ' it divides by the final width, and it replaces any superelevation slope.
                    dblCrossSlope = (ElevationTarget.GetElevation(AlignmentId, Origin.Station, Utilities.GetSide(CInt(SubassemblySide))) - Origin.Elevation) / dblLaneWidth
                    ' Clearing the flag stops the superelevation axis information from being
                    ' sent for a slope that no longer comes from superelevation.
                    OverrideExists = False
                Catch
                    ' If the elevation cannot be read, the warning is recorded and the slope
                    ' chosen earlier stays.
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Outside Elevation", "LaneOutsideSuperLayerVaryingWidth")
                End Try
            End If
        End If

        'output parameters
        Dim oParamDouble As ParamDouble = ParamsDoub.Add("Lane Width", dblLaneWidth)
        ' Outputs are published after both targets are applied, so they report the width and
        ' slope actually drawn. The early exits above skip them.
        If oParamDouble IsNot Nothing Then
            ' Same display string as the registration in GetOutputParametersImplement, so the
            ' output keeps its label when it is added again.
            oParamDouble.DisplayName = "11313"
            oParamDouble.Access = ParamAccessType.Output
            ' Typed as a distance here and as a grade for the slope below. The registration in
            ' GetOutputParametersImplement sets neither type.
            oParamDouble.TypeInfo = TypeInfoDouble.Distance
        End If
        ' Reports the final dblCrossSlope. From lowest to highest precedence, it comes from the
        ' default, then superelevation, then the elevation target.
        oParamDouble = ParamsDoub.Add("Lane Slope", dblCrossSlope)
        If oParamDouble IsNot Nothing Then
            oParamDouble.DisplayName = "10980"
            oParamDouble.Access = ParamAccessType.Output
            oParamDouble.TypeInfo = TypeInfoDouble.Grade
        End If

        'point geometry
        Dim dblOffset(SumOfPoints) As Double
        ' Offsets and elevations are parallel arrays indexed by point number, both sized 0 to 40
        ' with slot 0 unused.
        Dim dblElev(SumOfPoints) As Double
        ' These stay at 0 and are the origin every kWidth branch measures from, so kWidth layers
        ' always start directly under the insertion point.
        Dim dblInsideOffset As Double = 0.0
        Dim dblInsideElev As Double = 0.0

        ' Geometry is relative to the insertion point, so the inside top corner of layer 1 is
        ' always 0, 0.
        dblOffset(1) = Origin.Offset - Origin.Offset
        dblElev(1) = Origin.Elevation - Origin.Elevation
        dblOffset(2) = SideSign * dblLaneWidth
        ' The elevation change is width times slope on either side; only the offset is
        ' mirrored by SideSign. Example: a width of 12 and a slope of -0.02 put the outside
        ' edge at offset 12 (or -12 on the left) and elevation -0.24.
        dblElev(2) = dblLaneWidth * dblCrossSlope
        dblInsideOffset = 0.0
        dblInsideElev = 0.0

        'layer 2
        dblOffset(30) = dblOffset(1)
        ' Points 30 and 31 are layer 1's bottom corners, straight below its top corners by
        ' Pave1Depth. With the defaults they sit at 0, -0.083 and 12, -0.323.
        dblElev(30) = dblElev(1) - dblPave1Depth
        dblOffset(31) = dblOffset(2)
        dblElev(31) = dblElev(2) - dblPave1Depth
        ' A specification outside 0 to 3 matches no branch, and that layer's top points keep
        ' their initial 0, 0.
        If lngPave2WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            ' In this default case, layer 2's top corners equal layer 1's bottom corners exactly.
            ' Links 2 and 31 then join the same two positions.
            dblOffset(3) = dblOffset(30)
            dblElev(3) = dblElev(30)
            dblOffset(4) = dblOffset(31)
            dblElev(4) = dblElev(31)
        ElseIf lngPave2WidthSpecification = WidthSpecificationTypes.kWidth Then
            ' kWidth resets the layer to the lane itself, from offset 0 out to the lane width,
            ' dropped by the depths above. Any widening of upper layers is not carried.
            ' Example: a layer 1 depth of 0.083, width 12 and slope -0.02 give corners at 0,
            ' -0.083 and 12, -0.323.
            dblOffset(3) = dblInsideOffset
            dblElev(3) = dblInsideElev - dblPave1Depth
            dblOffset(4) = dblOffset(3) + dblLaneWidth * SideSign
            dblElev(4) = dblElev(3) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave2WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            ' Both edges are extended along the cross slope. Example on the right with slope
            ' -0.02, inside 1 and outside 2: the inside corner moves from 0, -0.083 to -1,
            ' -0.063, and the outside corner from 12, -0.323 to 14, -0.363.
            dblOffset(3) = dblOffset(30) - SideSign * dblPave2InsideExtendedWidth
            ' On the left, SideSign is -1, so an inside width of 1 moves the inside corner to
            ' offset +1, past the insertion point toward the other side. The elevation change is
            ' the same as on the right.
            dblElev(3) = dblElev(30) - dblPave2InsideExtendedWidth * dblCrossSlope
            ' The outside extension adds SideSign times the width, so on either side it grows away
            ' from the insertion point.
            dblOffset(4) = dblOffset(31) + SideSign * dblPave2OutsideExtendedWidth
            dblElev(4) = dblElev(31) + dblPave2OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave2WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            ' Only the inside edge is extended. The outside corner stays under the layer
            ' above, and the outside extended width is not used.
            dblOffset(3) = dblOffset(30) - SideSign * dblPave2InsideExtendedWidth
            dblElev(3) = dblElev(30) - dblPave2InsideExtendedWidth * dblCrossSlope
            dblOffset(4) = dblOffset(31)
            dblElev(4) = dblElev(31)
        End If

        'layer 3
        dblOffset(32) = dblOffset(3)
        ' Points 32 and 33 are layer 2's bottom corners, dropped by Pave2Depth from points 3 and
        ' 4, whichever branch placed those.
        dblElev(32) = dblElev(3) - dblPave2Depth
        dblOffset(33) = dblOffset(4)
        dblElev(33) = dblElev(4) - dblPave2Depth
        ' Each layer below repeats layer 2's four-branch pattern with its own specification, depth
        ' and extended widths. Each always builds from the bottom corners of the layer directly
        ' above.
        If lngPave3WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(5) = dblOffset(32)
            dblElev(5) = dblElev(32)
            dblOffset(6) = dblOffset(33)
            dblElev(6) = dblElev(33)
        ElseIf lngPave3WidthSpecification = WidthSpecificationTypes.kWidth Then
            ' The same zero inside offset as layer 2's kWidth case.
            dblOffset(5) = dblInsideOffset
            ' Same reset as layer 2, with the depths of every layer above summed. A change to
            ' the number of layers has to keep these sums in step.
            dblElev(5) = dblInsideElev - dblPave1Depth - dblPave2Depth
            ' With default depths, a width of 12 and a slope of -0.02, the top runs from 0, -0.166
            ' to 12, -0.406.
            dblOffset(6) = dblOffset(5) + dblLaneWidth * SideSign
            dblElev(6) = dblElev(5) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave3WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            ' Extensions add up because each layer starts from the one above. If layers 2 and 3
            ' both use an outside width of 2 on the right with slope -0.02, layer 2 reaches offset
            ' 14 and layer 3 reaches 16, at elevation -0.486.
            dblOffset(5) = dblOffset(32) - SideSign * dblPave3InsideExtendedWidth
            dblElev(5) = dblElev(32) - dblPave3InsideExtendedWidth * dblCrossSlope
            dblOffset(6) = dblOffset(33) + SideSign * dblPave3OutsideExtendedWidth
            dblElev(6) = dblElev(33) + dblPave3OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave3WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            ' Only the inside edge widens here; point 6 copies point 33.
            dblOffset(5) = dblOffset(32) - SideSign * dblPave3InsideExtendedWidth
            dblElev(5) = dblElev(32) - dblPave3InsideExtendedWidth * dblCrossSlope
            dblOffset(6) = dblOffset(33)
            dblElev(6) = dblElev(33)
        End If

        'layer 4
        dblOffset(8) = dblOffset(5)
        ' From here on, the inside bottom corner of the layer above takes a low point number: 8
        ' here, then 11, 14, 17, 20, 23 and 26. The outside bottom corners run 34 to 40, and the
        ' stack ends at 28 and 29.
        dblElev(8) = dblElev(5) - dblPave3Depth
        dblOffset(34) = dblOffset(6)
        dblElev(34) = dblElev(6) - dblPave3Depth
        ' Layer 4's top corners are points 7 and 9, because 8 is already the corner just below
        ' layer 3.
        If lngPave4WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(7) = dblOffset(8)
            dblElev(7) = dblElev(8)
            dblOffset(9) = dblOffset(34)
            dblElev(9) = dblElev(34)
        ElseIf lngPave4WidthSpecification = WidthSpecificationTypes.kWidth Then
            ' With defaults, the three depths above sum to 0.249, so the top runs from 0, -0.249
            ' to 12, -0.489.
            dblOffset(7) = dblInsideOffset
            dblElev(7) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth
            dblOffset(9) = dblOffset(7) + dblLaneWidth * SideSign
            dblElev(9) = dblElev(7) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave4WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(7) = dblOffset(8) - SideSign * dblPave4InsideExtendedWidth
            dblElev(7) = dblElev(8) - dblPave4InsideExtendedWidth * dblCrossSlope
            dblOffset(9) = dblOffset(34) + SideSign * dblPave4OutsideExtendedWidth
            dblElev(9) = dblElev(34) + dblPave4OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave4WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(7) = dblOffset(8) - SideSign * dblPave4InsideExtendedWidth
            dblElev(7) = dblElev(8) - dblPave4InsideExtendedWidth * dblCrossSlope
            dblOffset(9) = dblOffset(34)
            dblElev(9) = dblElev(34)
        End If

        'layer 5
        dblOffset(11) = dblOffset(7)
        ' Layer 5 drops from points 7 and 9 by Pave4Depth into points 11 and 35.
        dblElev(11) = dblElev(7) - dblPave4Depth
        dblOffset(35) = dblOffset(9)
        dblElev(35) = dblElev(9) - dblPave4Depth
        ' Layer 5's top corners are points 10 and 12. Point 12 is the one added with the LaneSub
        ' code before the point loop.
        If lngPave5WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(10) = dblOffset(11)
            dblElev(10) = dblElev(11)
            dblOffset(12) = dblOffset(35)
            dblElev(12) = dblElev(35)
        ElseIf lngPave5WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(10) = dblInsideOffset
            ' With defaults, the four depths sum to 0.332.
            dblElev(10) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth
            dblOffset(12) = dblOffset(10) + dblLaneWidth * SideSign
            dblElev(12) = dblElev(10) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave5WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(10) = dblOffset(11) - SideSign * dblPave5InsideExtendedWidth
            dblElev(10) = dblElev(11) - dblPave5InsideExtendedWidth * dblCrossSlope
            dblOffset(12) = dblOffset(35) + SideSign * dblPave5OutsideExtendedWidth
            dblElev(12) = dblElev(35) + dblPave5OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave5WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(10) = dblOffset(11) - SideSign * dblPave5InsideExtendedWidth
            dblElev(10) = dblElev(11) - dblPave5InsideExtendedWidth * dblCrossSlope
            dblOffset(12) = dblOffset(35)
            dblElev(12) = dblElev(35)
        End If

        'layer 6
        dblOffset(14) = dblOffset(10)
        ' Layer 6 drops from points 10 and 12 into 14 and 36. Its top corners are 13 and 15.
        dblElev(14) = dblElev(10) - dblPave5Depth
        dblOffset(36) = dblOffset(12)
        dblElev(36) = dblElev(12) - dblPave5Depth
        If lngPave6WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(13) = dblOffset(14)
            dblElev(13) = dblElev(14)
            dblOffset(15) = dblOffset(36)
            dblElev(15) = dblElev(36)
        ElseIf lngPave6WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(13) = dblInsideOffset
            ' With defaults, the five depths sum to 0.415.
            dblElev(13) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth - dblPave5Depth
            dblOffset(15) = dblOffset(13) + dblLaneWidth * SideSign
            dblElev(15) = dblElev(13) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave6WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(13) = dblOffset(14) - SideSign * dblPave6InsideExtendedWidth
            dblElev(13) = dblElev(14) - dblPave6InsideExtendedWidth * dblCrossSlope
            dblOffset(15) = dblOffset(36) + SideSign * dblPave6OutsideExtendedWidth
            dblElev(15) = dblElev(36) + dblPave6OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave6WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(13) = dblOffset(14) - SideSign * dblPave6InsideExtendedWidth
            dblElev(13) = dblElev(14) - dblPave6InsideExtendedWidth * dblCrossSlope
            dblOffset(15) = dblOffset(36)
            dblElev(15) = dblElev(36)
        End If

        'layer 7
        dblOffset(17) = dblOffset(13)
        ' Layer 7 drops from points 13 and 15 into 17 and 37. Its top corners are 16 and 18.
        dblElev(17) = dblElev(13) - dblPave6Depth
        dblOffset(37) = dblOffset(15)
        dblElev(37) = dblElev(15) - dblPave6Depth
        If lngPave7WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(16) = dblOffset(17)
            dblElev(16) = dblElev(17)
            dblOffset(18) = dblOffset(37)
            dblElev(18) = dblElev(37)
        ElseIf lngPave7WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(16) = dblInsideOffset
            ' With defaults, the six depths sum to 0.498.
            dblElev(16) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth - dblPave5Depth - dblPave6Depth
            dblOffset(18) = dblOffset(16) + dblLaneWidth * SideSign
            dblElev(18) = dblElev(16) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave7WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(16) = dblOffset(17) - SideSign * dblPave7InsideExtendedWidth
            dblElev(16) = dblElev(17) - dblPave7InsideExtendedWidth * dblCrossSlope
            dblOffset(18) = dblOffset(37) + SideSign * dblPave7OutsideExtendedWidth
            dblElev(18) = dblElev(37) + dblPave7OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave7WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(16) = dblOffset(17) - SideSign * dblPave7InsideExtendedWidth
            dblElev(16) = dblElev(17) - dblPave7InsideExtendedWidth * dblCrossSlope
            dblOffset(18) = dblOffset(37)
            dblElev(18) = dblElev(37)
        End If

        'layer 8
        dblOffset(20) = dblOffset(16)
        ' Layer 8 drops from points 16 and 18 into 20 and 38. Its top corners are 19 and 21.
        dblElev(20) = dblElev(16) - dblPave7Depth
        dblOffset(38) = dblOffset(18)
        dblElev(38) = dblElev(18) - dblPave7Depth
        If lngPave8WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(19) = dblOffset(20)
            dblElev(19) = dblElev(20)
            dblOffset(21) = dblOffset(38)
            dblElev(21) = dblElev(38)
        ElseIf lngPave8WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(19) = dblInsideOffset
            ' With defaults, the seven depths sum to 0.581.
            dblElev(19) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth - dblPave5Depth - dblPave6Depth - dblPave7Depth
            dblOffset(21) = dblOffset(19) + dblLaneWidth * SideSign
            dblElev(21) = dblElev(19) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave8WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(19) = dblOffset(20) - SideSign * dblPave8InsideExtendedWidth
            dblElev(19) = dblElev(20) - dblPave8InsideExtendedWidth * dblCrossSlope
            dblOffset(21) = dblOffset(38) + SideSign * dblPave8OutsideExtendedWidth
            dblElev(21) = dblElev(38) + dblPave8OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave8WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(19) = dblOffset(20) - SideSign * dblPave8InsideExtendedWidth
            dblElev(19) = dblElev(20) - dblPave8InsideExtendedWidth * dblCrossSlope
            dblOffset(21) = dblOffset(38)
            dblElev(21) = dblElev(38)
        End If

        'layer 9
        dblOffset(23) = dblOffset(19)
        ' Layer 9 drops from points 19 and 21 into 23 and 39. Its top corners are 22 and 24.
        dblElev(23) = dblElev(19) - dblPave8Depth
        dblOffset(39) = dblOffset(21)
        dblElev(39) = dblElev(21) - dblPave8Depth
        If lngPave9WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(22) = dblOffset(23)
            dblElev(22) = dblElev(23)
            dblOffset(24) = dblOffset(39)
            dblElev(24) = dblElev(39)
        ElseIf lngPave9WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(22) = dblInsideOffset
            ' With defaults, the eight depths sum to 0.664.
            dblElev(22) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth - dblPave5Depth - dblPave6Depth - dblPave7Depth - dblPave8Depth
            dblOffset(24) = dblOffset(22) + dblLaneWidth * SideSign
            dblElev(24) = dblElev(22) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave9WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(22) = dblOffset(23) - SideSign * dblPave9InsideExtendedWidth
            dblElev(22) = dblElev(23) - dblPave9InsideExtendedWidth * dblCrossSlope
            dblOffset(24) = dblOffset(39) + SideSign * dblPave9OutsideExtendedWidth
            dblElev(24) = dblElev(39) + dblPave9OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave9WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(22) = dblOffset(23) - SideSign * dblPave9InsideExtendedWidth
            dblElev(22) = dblElev(23) - dblPave9InsideExtendedWidth * dblCrossSlope
            dblOffset(24) = dblOffset(39)
            dblElev(24) = dblElev(39)
        End If

        'layer 10
        dblOffset(26) = dblOffset(22)
        ' Layer 10 drops from points 22 and 24 into 26 and 40. Its top corners are 25 and 27.
        dblElev(26) = dblElev(22) - dblPave9Depth
        dblOffset(40) = dblOffset(24)
        dblElev(40) = dblElev(24) - dblPave9Depth
        If lngPave10WidthSpecification = WidthSpecificationTypes.kMatchHigherPavementLayer Then
            dblOffset(25) = dblOffset(26)
            dblElev(25) = dblElev(26)
            dblOffset(27) = dblOffset(40)
            dblElev(27) = dblElev(40)
        ElseIf lngPave10WidthSpecification = WidthSpecificationTypes.kWidth Then
            dblOffset(25) = dblInsideOffset
            ' With defaults, the nine depths sum to 0.747, so the top runs from 0, -0.747 to 12,
            ' -0.987.
            dblElev(25) = dblInsideElev - dblPave1Depth - dblPave2Depth - dblPave3Depth - dblPave4Depth - dblPave5Depth - dblPave6Depth - dblPave7Depth - dblPave8Depth - dblPave9Depth
            dblOffset(27) = dblOffset(25) + dblLaneWidth * SideSign
            dblElev(27) = dblElev(25) + dblLaneWidth * dblCrossSlope
        ElseIf lngPave10WidthSpecification = WidthSpecificationTypes.kInsideOffsetOutsideOffset Then
            dblOffset(25) = dblOffset(26) - SideSign * dblPave10InsideExtendedWidth
            dblElev(25) = dblElev(26) - dblPave10InsideExtendedWidth * dblCrossSlope
            dblOffset(27) = dblOffset(40) + SideSign * dblPave10OutsideExtendedWidth
            dblElev(27) = dblElev(40) + dblPave10OutsideExtendedWidth * dblCrossSlope
        ElseIf lngPave10WidthSpecification = WidthSpecificationTypes.kInsideOffsetWidth Then
            dblOffset(25) = dblOffset(26) - SideSign * dblPave10InsideExtendedWidth
            dblElev(25) = dblElev(26) - dblPave10InsideExtendedWidth * dblCrossSlope
            dblOffset(27) = dblOffset(40)
            dblElev(27) = dblElev(40)
        End If

        ' No layer lies below layer 10, so these two corners close the stack; the link between
        ' them takes the datum code.
        dblOffset(28) = dblOffset(25)
        ' With all defaults, point 28 lands at 0, -0.83 and point 29 at 12, -1.07, the full 0.83
        ' stack below the lane's top.
        dblElev(28) = dblElev(25) - dblPave10Depth
        dblOffset(29) = dblOffset(27)
        dblElev(29) = dblElev(27) - dblPave10Depth

        'points
        Dim oPoints As PointCollection = corridorState.Points
        Dim oLinks As LinkCollection = corridorState.Links
        Dim oShapes As ShapeCollection = corridorState.Shapes
        ' Indexed like dblOffset and dblElev, so oPoint(n) is placed at dblOffset(n), dblElev(n).
        Dim oPoint(SumOfPoints) As Autodesk.Civil.DatabaseServices.Point
        Dim oLink(SumOfLinks) As Link
        Dim oShape(SumOfShapes) As Autodesk.Civil.DatabaseServices.Shape

        ' Point 1 sits at the insertion point itself.
        oPoint(1) = oPoints.Add(dblOffset(1), dblElev(1), CodesSpecific.Codes.ETW.Code)
        ' Only a value of exactly 1 adds the crown codes, and only to the inside top corners
        ' of layers 1 to 5.
        If lngCrownPtOnInside = 1 Then
            ' TryAdd attaches a second code to a point that already has one from its Add.
            oPoint(1).Codes.TryAdd(CodesSpecific.Codes.Crown.Code)
        End If
        ' Point 2 is the lane's outside top edge.
        oPoint(2) = oPoints.Add(dblOffset(2), dblElev(2), CodesSpecific.Codes.Lane.Code)
        ' Layer 2's top corners carry the Pave1 codes, layer 3's the Pave2 codes and layer 4's the
        ' Pave3 codes. Layer 5's corners carry the Sub codes.
        oPoint(3) = oPoints.Add(dblOffset(3), dblElev(3), CodesSpecific.Codes.ETWPave1.Code)
        If lngCrownPtOnInside = 1 Then
            oPoint(3).Codes.TryAdd(CodesSpecific.Codes.CrownPave1.Code)
        End If
        oPoint(4) = oPoints.Add(dblOffset(4), dblElev(4), CodesSpecific.Codes.LanePave1.Code)
        oPoint(5) = oPoints.Add(dblOffset(5), dblElev(5), CodesSpecific.Codes.ETWPave2.Code)
        If lngCrownPtOnInside = 1 Then
            oPoint(5).Codes.TryAdd(CodesSpecific.Codes.CrownPave2.Code)
        End If
        oPoint(6) = oPoints.Add(dblOffset(6), dblElev(6), CodesSpecific.Codes.LanePave2.Code)
        oPoint(7) = oPoints.Add(dblOffset(7), dblElev(7), CodesSpecific.Codes.ETWPave3.Code)
        If lngCrownPtOnInside = 1 Then
            ' Point 7's crown code is CrownBase, so it does not share the suffix of its other
            ' code.
            oPoint(7).Codes.TryAdd(CodesSpecific.Codes.CrownBase.Code)
        End If
        ' Point 8 is layer 3's inside bottom corner and carries no code.
        oPoint(8) = oPoints.Add(dblOffset(8), dblElev(8), "")
        oPoint(9) = oPoints.Add(dblOffset(9), dblElev(9), CodesSpecific.Codes.LanePave3.Code)
        oPoint(10) = oPoints.Add(dblOffset(10), dblElev(10), CodesSpecific.Codes.ETWSub.Code)
        If lngCrownPtOnInside = 1 Then
            oPoint(10).Codes.TryAdd(CodesSpecific.Codes.CrownSub.Code)
        End If
        ' Added ahead of the loop so it can carry LaneSub. The loop then skips index 12.
        oPoint(12) = oPoints.Add(dblOffset(12), dblElev(12), CodesSpecific.Codes.LaneSub.Code)
        ' Point 12 is skipped because it was already added with its LaneSub code; adding it
        ' again would replace the array entry with a new uncoded point. Point 11 and points 13
        ' to 40 get no code.
        For i As Integer = 11 To 40
            If i <> 12 Then
                oPoint(i) = oPoints.Add(dblOffset(i), dblElev(i), "")
            End If
        Next

        'links
        Dim oLinkPts(1) As Autodesk.Civil.DatabaseServices.Point
        ' Links 1 to 10 are layer tops, 11 to 20 inside edges, 21 to 30 outside edges and 31
        ' to 40 bottoms. The shapes below rely on this numbering.
        oLinkPts(0) = oPoint(1)
        oLinkPts(1) = oPoint(2)
        ' Link 1 is the lane surface and the only link given two codes.
        oLink(1) = oLinks.Add(oLinkPts, CodesSpecific.Codes.Top.Code)
        oLink(1).Codes.TryAdd(CodesSpecific.Codes.Pave.Code)
        oLinkPts(0) = oPoint(3)
        oLinkPts(1) = oPoint(4)
        ' Links 2 to 5 carry codes. Links 6 to 10, the tops of the deeper layers, carry none.
        oLink(2) = oLinks.Add(oLinkPts, CodesSpecific.Codes.Pave1.Code)
        oLinkPts(0) = oPoint(5)
        oLinkPts(1) = oPoint(6)
        oLink(3) = oLinks.Add(oLinkPts, CodesSpecific.Codes.Pave2.Code)
        oLinkPts(0) = oPoint(7)
        oLinkPts(1) = oPoint(9)
        ' Layer 4's top runs from 7 to 9 because 8 is the inside bottom corner of layer 3.
        oLink(4) = oLinks.Add(oLinkPts, CodesSpecific.Codes.Base.Code)
        oLinkPts(0) = oPoint(10)
        oLinkPts(1) = oPoint(12)
        oLink(5) = oLinks.Add(oLinkPts, CodesSpecific.Codes.SubBase.Code)
        oLinkPts(0) = oPoint(13)
        oLinkPts(1) = oPoint(15)
        oLink(6) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(16)
        oLinkPts(1) = oPoint(18)
        oLink(7) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(19)
        oLinkPts(1) = oPoint(21)
        oLink(8) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(22)
        oLinkPts(1) = oPoint(24)
        oLink(9) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(25)
        oLinkPts(1) = oPoint(27)
        oLink(10) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(1)
        oLinkPts(1) = oPoint(30)
        ' Link 11 is the first inside edge. Each inside edge runs from a layer's inside top corner
        ' down to its inside bottom corner, here from point 1 to point 30.
        oLink(11) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(3)
        oLinkPts(1) = oPoint(32)
        oLink(12) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(5)
        oLinkPts(1) = oPoint(8)
        ' Link 13 runs from point 5 to point 8, following the switch to low numbers for inside
        ' bottom corners.
        oLink(13) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(7)
        oLinkPts(1) = oPoint(11)
        oLink(14) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(10)
        oLinkPts(1) = oPoint(14)
        oLink(15) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(13)
        oLinkPts(1) = oPoint(17)
        oLink(16) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(16)
        oLinkPts(1) = oPoint(20)
        oLink(17) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(19)
        oLinkPts(1) = oPoint(23)
        oLink(18) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(22)
        oLinkPts(1) = oPoint(26)
        oLink(19) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(25)
        oLinkPts(1) = oPoint(28)
        ' Link 20, layer 10's inside edge, ends at point 28, the stack's last inside corner.
        oLink(20) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(2)
        oLinkPts(1) = oPoint(31)
        ' Link 21 is the first outside edge, here from point 2 down to point 31.
        oLink(21) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(4)
        oLinkPts(1) = oPoint(33)
        oLink(22) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(6)
        oLinkPts(1) = oPoint(34)
        oLink(23) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(9)
        oLinkPts(1) = oPoint(35)
        ' Link 24 starts at point 9 because layer 4's outside top corner is 9.
        oLink(24) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(12)
        oLinkPts(1) = oPoint(36)
        oLink(25) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(15)
        oLinkPts(1) = oPoint(37)
        oLink(26) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(18)
        oLinkPts(1) = oPoint(38)
        oLink(27) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(21)
        oLinkPts(1) = oPoint(39)
        oLink(28) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(24)
        oLinkPts(1) = oPoint(40)
        oLink(29) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(27)
        oLinkPts(1) = oPoint(29)
        ' Link 30, layer 10's outside edge, ends at point 29 rather than at a point in the 30s.
        oLink(30) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(30)
        oLinkPts(1) = oPoint(31)
        ' Link 31 is the first bottom. Whenever layer 2 matches layer 1, it joins the same two
        ' positions as link 2, yet it stays a separate link so shape 1 can close on its own links.
        oLink(31) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(32)
        oLinkPts(1) = oPoint(33)
        oLink(32) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(8)
        oLinkPts(1) = oPoint(34)
        ' Link 33 is layer 3's bottom, from point 8 to point 34.
        oLink(33) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(11)
        oLinkPts(1) = oPoint(35)
        oLink(34) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(14)
        oLinkPts(1) = oPoint(36)
        oLink(35) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(17)
        oLinkPts(1) = oPoint(37)
        oLink(36) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(20)
        oLinkPts(1) = oPoint(38)
        oLink(37) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(23)
        oLinkPts(1) = oPoint(39)
        oLink(38) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(26)
        oLinkPts(1) = oPoint(40)
        oLink(39) = oLinks.Add(oLinkPts, "")
        oLinkPts(0) = oPoint(28)
        oLinkPts(1) = oPoint(29)
        ' Link 40 is the bottom of the whole stack, between points 28 and 29.
        oLink(40) = oLinks.Add(oLinkPts, CodesSpecific.Codes.Datum.Code)

        'shapes
        Dim oShapeLinks(3) As Link
        ' Each shape is closed by its layer's top, outside edge, bottom and inside edge links
        ' in that order, so layer k uses links k, 20+k, 30+k and 10+k.
        oShapeLinks(0) = oLink(1)
        ' Shape 1 gets the Pave1 code, shapes 2 to 4 get Pave2, Base and SubBase, and shapes 5 to
        ' 10 get none.
        oShapeLinks(1) = oLink(21)
        oShapeLinks(2) = oLink(31)
        oShapeLinks(3) = oLink(11)
        oShape(1) = oShapes.Add(oShapeLinks, CodesSpecific.Codes.Pave1.Code)
        oShapeLinks(0) = oLink(2)
        oShapeLinks(1) = oLink(22)
        oShapeLinks(2) = oLink(32)
        oShapeLinks(3) = oLink(12)
        oShape(2) = oShapes.Add(oShapeLinks, CodesSpecific.Codes.Pave2.Code)
        oShapeLinks(0) = oLink(3)
        oShapeLinks(1) = oLink(23)
        oShapeLinks(2) = oLink(33)
        oShapeLinks(3) = oLink(13)
        oShape(3) = oShapes.Add(oShapeLinks, CodesSpecific.Codes.Base.Code)
        oShapeLinks(0) = oLink(4)
        oShapeLinks(1) = oLink(24)
        oShapeLinks(2) = oLink(34)
        oShapeLinks(3) = oLink(14)
        oShape(4) = oShapes.Add(oShapeLinks, CodesSpecific.Codes.SubBase.Code)
        oShapeLinks(0) = oLink(5)
        oShapeLinks(1) = oLink(25)
        oShapeLinks(2) = oLink(35)
        oShapeLinks(3) = oLink(15)
        oShape(5) = oShapes.Add(oShapeLinks, "")
        oShapeLinks(0) = oLink(6)
        oShapeLinks(1) = oLink(26)
        oShapeLinks(2) = oLink(36)
        oShapeLinks(3) = oLink(16)
        oShape(6) = oShapes.Add(oShapeLinks, "")
        oShapeLinks(0) = oLink(7)
        oShapeLinks(1) = oLink(27)
        oShapeLinks(2) = oLink(37)
        oShapeLinks(3) = oLink(17)
        oShape(7) = oShapes.Add(oShapeLinks, "")
        oShapeLinks(0) = oLink(8)
        oShapeLinks(1) = oLink(28)
        oShapeLinks(2) = oLink(38)
        oShapeLinks(3) = oLink(18)
        oShape(8) = oShapes.Add(oShapeLinks, "")
        oShapeLinks(0) = oLink(9)
        oShapeLinks(1) = oLink(29)
        oShapeLinks(2) = oLink(39)
        oShapeLinks(3) = oLink(19)
        oShape(9) = oShapes.Add(oShapeLinks, "")
        ' Layer 10 is closed by bottom link 40, which carries the datum code.
        oShapeLinks(0) = oLink(10)
        oShapeLinks(1) = oLink(30)
        oShapeLinks(2) = oLink(40)
        oShapeLinks(3) = oLink(20)
        oShape(10) = oShapes.Add(oShapeLinks, "")

        ' Axis-of-rotation information is sent only when the slope came from the alignment's
        ' superelevation. A default slope, or a slope from an elevation target (which clears
        ' OverrideExists), leaves it unset.
        If OverrideExists Then
            ' Whenever this runs, dblXsectionSlope equals dblCrossSlope, because the only later
            ' change to dblCrossSlope also clears OverrideExists. lngSegmentType names the side
            ' whose lookup succeeded.
            corridorState.SetAxisOfRotationInformation(False, dblXsectionSlope, lngSegmentType, False)
        End If

        'write back parameters
        ParamsLong.Add("Side", CInt(SubassemblySide))
        ParamsDoub.Add("LaneWidth", dblLaneWidth)
        ' This is the slope after the version check, not the slope drawn, which may have come from
        ' superelevation or the elevation target.
        ParamsDoub.Add("DefaultSlope", dblDefaultSlope)
        ParamsString.Add("Pave1Name", strPave1Name)
        ParamsDoub.Add("Pave1Depth", dblPave1Depth)
        ParamsString.Add("Pave2Name", strPave2Name)
        ParamsDoub.Add("Pave2Depth", dblPave2Depth)
        ' Each specification is written back as read, including values outside 0 to 3.
        ParamsLong.Add("Pave2WidthSpecification", CInt(lngPave2WidthSpecification))
        ParamsDoub.Add("Pave2InsideExtendedWidth", dblPave2InsideExtendedWidth)
        ParamsDoub.Add("Pave2OutsideExtendedWidth", dblPave2OutsideExtendedWidth)
        ParamsString.Add("Pave3Name", strPave3Name)
        ParamsDoub.Add("Pave3Depth", dblPave3Depth)
        ParamsLong.Add("Pave3WidthSpecification", CInt(lngPave3WidthSpecification))
        ParamsDoub.Add("Pave3InsideExtendedWidth", dblPave3InsideExtendedWidth)
        ParamsDoub.Add("Pave3OutsideExtendedWidth", dblPave3OutsideExtendedWidth)
        ParamsString.Add("Pave4Name", strPave4Name)
        ParamsDoub.Add("Pave4Depth", dblPave4Depth)
        ParamsLong.Add("Pave4WidthSpecification", CInt(lngPave4WidthSpecification))
        ParamsDoub.Add("Pave4InsideExtendedWidth", dblPave4InsideExtendedWidth)
        ParamsDoub.Add("Pave4OutsideExtendedWidth", dblPave4OutsideExtendedWidth)
        ParamsString.Add("Pave5Name", strPave5Name)
        ParamsDoub.Add("Pave5Depth", dblPave5Depth)
        ParamsLong.Add("Pave5WidthSpecification", CInt(lngPave5WidthSpecification))
        ParamsDoub.Add("Pave5InsideExtendedWidth", dblPave5InsideExtendedWidth)
        ParamsDoub.Add("Pave5OutsideExtendedWidth", dblPave5OutsideExtendedWidth)
        ParamsString.Add("Pave6Name", strPave6Name)
        ParamsDoub.Add("Pave6Depth", dblPave6Depth)
        ParamsLong.Add("Pave6WidthSpecification", CInt(lngPave6WidthSpecification))
        ParamsDoub.Add("Pave6InsideExtendedWidth", dblPave6InsideExtendedWidth)
        ParamsDoub.Add("Pave6OutsideExtendedWidth", dblPave6OutsideExtendedWidth)
        ParamsString.Add("Pave7Name", strPave7Name)
        ParamsDoub.Add("Pave7Depth", dblPave7Depth)
        ParamsLong.Add("Pave7WidthSpecification", CInt(lngPave7WidthSpecification))
        ParamsDoub.Add("Pave7InsideExtendedWidth", dblPave7InsideExtendedWidth)
        ParamsDoub.Add("Pave7OutsideExtendedWidth", dblPave7OutsideExtendedWidth)
        ParamsString.Add("Pave8Name", strPave8Name)
        ParamsDoub.Add("Pave8Depth", dblPave8Depth)
        ParamsLong.Add("Pave8WidthSpecification", CInt(lngPave8WidthSpecification))
        ParamsDoub.Add("Pave8InsideExtendedWidth", dblPave8InsideExtendedWidth)
        ParamsDoub.Add("Pave8OutsideExtendedWidth", dblPave8OutsideExtendedWidth)
        ParamsString.Add("Pave9Name", strPave9Name)
        ParamsDoub.Add("Pave9Depth", dblPave9Depth)
        ParamsLong.Add("Pave9WidthSpecification", CInt(lngPave9WidthSpecification))
        ParamsDoub.Add("Pave9InsideExtendedWidth", dblPave9InsideExtendedWidth)
        ParamsDoub.Add("Pave9OutsideExtendedWidth", dblPave9OutsideExtendedWidth)
        ParamsString.Add("Pave10Name", strPave10Name)
        ParamsDoub.Add("Pave10Depth", dblPave10Depth)
        ParamsLong.Add("Pave10WidthSpecification", CInt(lngPave10WidthSpecification))
        ParamsDoub.Add("Pave10InsideExtendedWidth", dblPave10InsideExtendedWidth)
        ParamsDoub.Add("Pave10OutsideExtendedWidth", dblPave10OutsideExtendedWidth)
        ' Written back last, with the same spelling as its registration and read.
        ParamsLong.Add("CrownPointonInside", CInt(lngCrownPtOnInside))
    End Sub

End Class
