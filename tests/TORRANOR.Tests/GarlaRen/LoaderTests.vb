Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework.Core

Namespace GarlaRen

    ''' <summary>
    ''' The plug-in as the host creates it. Handing it the plug-in manager starts the app spaces, whose container holds WPF
    ''' controls, so under Mono only what the loader does without them is driven here.
    ''' </summary>
    Public Class LoaderTests

        ''' <summary>The data source that the loader's setting names; the project holds another one first.</summary>
        Private Shared ReadOnly Named As ISHDataSource = TestData.Open("TORRANOR")

        ''' <summary>The loader listens to the spaces' shared events, so the host creates one for the whole run.</summary>
        Private Shared ReadOnly Loader As New Lazy(Of Global.GarlaRen.TORRANORLoader)(
            Function()
                XMLProject.Open(New ISHDataSource("DRARALIO_SQLServer", ":memory:"), Named)
                Return New Global.GarlaRen.TORRANORLoader()
            End Function)

        <Fact>
        Public Sub LoaderAnswersFromTheDataSourceItsSettingNames()
            Named.ExcecuteNonQuery("INSERT INTO Q_ITEMS_DRAWING_REF (HID, RKV_ID, HANDLE, DWF_NAME) VALUES ('A-1', '01-1', '4F', 'Plan 1.dwf')")
            Assert.Equal("Plan 1.dwf", Loader.Value.QueryInformation("DwfFromHid:A-1", "", "Test"))
        End Sub

        <Fact>
        Public Sub StepsThroughATradesElementsInTheOrderOfTheirFields()
            Assert.NotNull(Loader.Value)
            XMLDoc.CurrentXMLDoc = New XMLDoc("plan.xml")
            Dim doc = XMLDoc.CurrentXMLDoc.GraphDoc
            For Each element In {New With {.Name = "A", .Room = "3.01"}, New With {.Name = "B", .Room = "1.01"}, New With {.Name = "C", .Room = "2.01"}}
                Dim node As New ISHGraphNode
                node.ThemeFieldValColl("TUERSCHILDNUMMER") = element.Room
                doc.AddGraphObject(New ISHGBase(doc, element.Name) With {.Name = element.Name, .RKVId = element.Name, .GewerkID = TORRANORGewerk.TGA, .AttachedObjects = node})
            Next
            doc.AddGraphObject(New ISHGBase(doc, "X") With {.Name = "X", .RKVId = "0", .GewerkID = 99})
            CType(doc.GraphObjects("C"), ISHGBase).SelectMe()

            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", 1))
            Assert.Equal("A", SelectedName(doc))
            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", 1))
            Assert.Equal("B", SelectedName(doc))
            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", -1))
            Assert.Equal("A", SelectedName(doc))

            ' A loader that first steps on a drawing with no element of the trade and nothing selected selects nothing.
            XMLDoc.CurrentXMLDoc = New XMLDoc("plan.xml")
            Assert.NotNull(New Global.GarlaRen.TORRANORLoader())
            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", 1))
            Assert.Equal(0, XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count)
        End Sub

        <Fact>
        Public Sub HostHandsTheDrawingsSelectionToItsPlugIns()
            Dim host As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim plugIn As New Bestattung.Collector
            host.LoadPlugIn(plugIn)
            host.OpenDrawing("plan.xml")
            Dim doc = XMLDoc.CurrentXMLDoc.GraphDoc
            doc.AddGraphObject(New ISHGBase(doc, "R1") With {.RKVId = "R1"})

            CType(doc.GraphObjects("R1"), ISHGBase).SelectMe()
            Assert.Equal({"R1"}, plugIn.Selected.Cast(Of ISHGBase).Select(Function(g) g.RKVId))
        End Sub

        Private Shared Function SelectedName(doc As ISH.ISH2DEngine.ISHDocuments.ISHGDocument) As String
            Return CType(doc.SelectedObjects.Item(0), ISHGBase).Name
        End Function

    End Class

End Namespace
