' Defines the abstract data layer for the ticker: one MustOverride member for each operation the
' business controller calls, plus a shared instance. The shared constructor runs once, before the
' type is first used, and builds the concrete provider by reflection. Each later Instance call
' returns that same object.
Imports System.Data
Imports DotNetNuke

Namespace ElriLio.DNN.Modules.StockTicker.Data

    Public MustInherit Class DataProvider

        '//-------------------------------------------------------------------------
        '/// The Instance method should never change, no matter what data store is
        '/// used
        '//-------------------------------------------------------------------------
        Private Shared objProvider As DataProvider = Nothing
        ''' <summary>
        ''' Readers returned by these members are consumed by CBO in the controller, which matches
        ''' their columns to StockTickerInfo properties.
        ''' </summary>
        Public MustOverride Function GetStockTicker(ByVal itemId As Integer, ByVal moduleId As Integer) As IDataReader
        Public MustOverride Function ListStockTicker() As IDataReader
        Public MustOverride Function ListStockTickerByModules(ByVal moduleId As Integer, ByVal portalId As Integer) As IDataReader
        Public MustOverride Function ListStockTickerByModulesForUser(ByVal moduleId As Integer, ByVal portalId As Integer, ByVal userId As Integer) As IDataReader
        Public MustOverride Function AddStockTicker(ByVal moduleId As Integer, ByVal portalId As Integer, ByVal stockSymbol As String, ByVal sortOrder As Integer, ByVal lastUpdated As DateTime, ByVal symbolValues As String, ByVal UserId As Integer) As Integer
        Public MustOverride Sub UpdateStockTicker(ByVal itemId As Integer, ByVal moduleId As Integer, ByVal portalId As Integer, ByVal stockSymbol As String, ByVal sortOrder As Integer, ByVal lastUpdated As DateTime, ByVal symbolValues As String, ByVal UserId As Integer)
        Public MustOverride Sub DeleteStockTicker(ByVal itemId As Integer)


        Shared Sub New()
            CreateProvider()
        End Sub

        Private Shared Sub CreateProvider()
            ' CreateObject gets the "data" provider type, this namespace and the assembly name;
            ' the CType fails if the created class does not inherit DataProvider.
            objProvider = CType(Framework.Reflection.CreateObject("data", "ElriLio.DNN.Modules.StockTicker.Data", "ElriLio.DNN.Modules.StockTicker"), DataProvider)
        End Sub

        Public Shared Shadows Function Instance() As DataProvider
            Return objProvider
        End Function

    End Class

End Namespace
