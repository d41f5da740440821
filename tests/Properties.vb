' The tests start sites of their own; one at a time keeps each within the machine's two cores.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("ControllerTestsFirst", "Tests")>

' Under Mono, once a SOAP client has been built in a process, appSettings read back empty there; the
' controller test finds its provider through appSettings, so it runs before the quote client's test.
Public Class ControllerTestsFirst
    Implements ITestCollectionOrderer

    Public Function OrderTestCollections(ByVal collections As IEnumerable(Of Abstractions.ITestCollection)) As IEnumerable(Of Abstractions.ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) If(c.DisplayName.EndsWith(" ControllerTests"), 0, 1))
    End Function

End Class
