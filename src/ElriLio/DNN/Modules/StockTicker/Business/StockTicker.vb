' Holds one ticker row as a set of properties and moves it to and from the store through the
' module's data provider. StockTickerController fetches DataProvider.Instance in each of its
' methods. Its read methods hand the returned IDataReader to CBO, which builds StockTickerInfo
' objects by matching column names to property names. Add, Update and Delete instead unpack a
' StockTickerInfo into the provider's scalar parameters. The controller keeps no fields, so any
' instance behaves the same as any other.
Imports System
Imports DotNetNuke.Common.Utilities

Namespace ElriLio.DNN.Modules.StockTicker.Business

    ''' <summary>
    ''' Property names must stay equal to the reader's column names, because CBO fills them by name.
    ''' </summary>
    Public Class StockTickerInfo
        '//-------------------------------------------------------------------------
        '/// Private member variables
        '//-------------------------------------------------------------------------
        Private _itemId As Integer
        Private _moduleId As Integer
        Private _portalId As Integer
        Private _stockSymbol As String
        Private _sortOrder As Integer
        Private _lastUpdated As DateTime
        Private _symbolValues As String
        Private _userId As Integer

        '//-------------------------------------------------------------------------
        '/// Public Functions / Subroutines
        '//-------------------------------------------------------------------------
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Takes every field except UserId, which stays 0 until the UserId property is set; Add and
        ''' Update both send UserId, so it should be assigned before either is called.
        ''' </summary>
        Public Sub New(ByVal itemId As Integer, ByVal moduleId As Integer, ByVal portalId As Integer, ByVal stockSymbol As String, ByVal sortOrder As Integer, ByVal lastUpdated As DateTime, ByVal symbolValues As String)
            Me.ItemId = itemId
            Me.ModuleId = moduleId
            Me.PortalId = portalId
            Me.StockSymbol = stockSymbol
            Me.SortOrder = sortOrder
            Me.LastUpdated = lastUpdated
            Me.SymbolValues = symbolValues
        End Sub

        '//-------------------------------------------------------------------------
        '/// Public Properties
        '//-------------------------------------------------------------------------
        Public Property ItemId() As Integer
            Get
                Return _itemId
            End Get
            Set(ByVal Value As Integer)
                _itemId = Value
            End Set
        End Property

        Public Property ModuleId() As Integer
            Get
                Return _moduleId
            End Get
            Set(ByVal Value As Integer)
                _moduleId = Value
            End Set
        End Property

        Public Property PortalId() As Integer
            Get
                Return _portalId
            End Get
            Set(ByVal Value As Integer)
                _portalId = Value
            End Set
        End Property

        Public Property StockSymbol() As String
            Get
                Return _stockSymbol
            End Get
            Set(ByVal Value As String)
                _stockSymbol = Value
            End Set
        End Property

        Public Property SortOrder() As Integer
            Get
                Return _sortOrder
            End Get
            Set(ByVal Value As Integer)
                _sortOrder = Value
            End Set
        End Property

        Public Property LastUpdated() As DateTime
            Get
                Return _lastUpdated
            End Get
            Set(ByVal Value As DateTime)
                _lastUpdated = Value
            End Set
        End Property

        Public Property SymbolValues() As String
            Get
                Return _symbolValues
            End Get
            Set(ByVal Value As String)
                _symbolValues = Value
            End Set
        End Property

        Public Property UserId() As Integer
            Get
                Return _userId
            End Get
            Set(ByVal Value As Integer)
                _userId = Value
            End Set
        End Property

    End Class

    Public Class StockTickerController

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Get is bracketed because it is a reserved word in VB. The row is looked up by both
        ''' itemId and moduleId, and CBO.FillObject maps it onto a new StockTickerInfo.
        ''' </summary>
        Public Function [Get](ByVal itemId As Integer, ByVal moduleId As Integer) As StockTickerInfo

            Return CType(CBO.FillObject(Data.DataProvider.Instance().GetStockTicker(itemId, moduleId), GetType(StockTickerInfo)), StockTickerInfo)

        End Function

        ''' <summary>
        ''' Returns every row with no module, portal or user filter.
        ''' </summary>
        Public Function List() As ArrayList

            Return CBO.FillCollection(Data.DataProvider.Instance().ListStockTicker(), GetType(StockTickerInfo))

        End Function

        ''' <summary>
        ''' Same mapping as List, but the provider filters by module and portal.
        ''' </summary>
        Public Function ListByModules(ByVal moduleId As Integer, ByVal portalId As Integer) As ArrayList

            Return CBO.FillCollection(Data.DataProvider.Instance().ListStockTickerByModules(moduleId, portalId), GetType(StockTickerInfo))

        End Function

        ''' <summary>
        ''' Adds the user to the module and portal filter, for per-user ticker lists.
        ''' </summary>
        Public Function ListByModulesForUser(ByVal moduleId As Integer, ByVal portalId As Integer, ByVal userId As Integer) As ArrayList

            Return CBO.FillCollection(Data.DataProvider.Instance().ListStockTickerByModulesForUser(moduleId, portalId, userId), GetType(StockTickerInfo))

        End Function

        Public Function Add(ByVal objStockTicker As StockTickerInfo) As Integer

            ' Sends every field except ItemId and returns the provider's integer result unchanged.
            Return Data.DataProvider.Instance().AddStockTicker(objStockTicker.ModuleId, objStockTicker.PortalId, objStockTicker.StockSymbol, objStockTicker.SortOrder, objStockTicker.LastUpdated, objStockTicker.SymbolValues, objStockTicker.UserId)

        End Function

        Public Sub Update(ByVal objStockTicker As StockTickerInfo)

            ' ItemId travels with all the other fields, so the object should come from an earlier
            ' read or have ItemId set.
            Data.DataProvider.Instance().UpdateStockTicker(objStockTicker.ItemId, objStockTicker.ModuleId, objStockTicker.PortalId, objStockTicker.StockSymbol, objStockTicker.SortOrder, objStockTicker.LastUpdated, objStockTicker.SymbolValues, objStockTicker.UserId)

        End Sub

        Public Sub Delete(ByVal itemId As Integer)

            ' Deletes by itemId alone; no module or portal is checked here.
            Data.DataProvider.Instance().DeleteStockTicker(itemId)

        End Sub

    End Class

End Namespace
