Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports BridaTor.Common
Imports System.Data
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' A drawing object that renders a barcode whose encoded text can be a literal, a designer sample
''' or a value resolved from record data. Each property stores its value through the base Set
''' helper, passing its backing field and property name. All three Bake overloads let the base Bake
''' produce the copy, then overwrite the copy's Data: with DesignerData when no record is given, or
''' with BakeInternal's result for the original's Data against the supplied values. GetVariables
''' reports the variable names Data depends on, in addition to those the base reports.
''' </summary>
Public Class Barcode
    Inherits RectangularObject

#Region "DrawingObject Properties and Methods"

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Barcode"
        End Get
    End Property

    ''' <summary>
    ''' Because the enum shares the property's name, BarcodeType.CODE_128 here names the enum
    ''' member, so new barcodes default to Code 128.
    ''' </summary>
    Private _BarcodeType As BarcodeType = BarcodeType.CODE_128
    Public Property BarcodeType() As BarcodeType
        Get
            Return _BarcodeType
        End Get
        Set(ByVal value As BarcodeType)
            ' The backing field is passed along with the property name, and that name string must
            ' match the property exactly.
            MyBase.Set(Of BarcodeType)(_BarcodeType, value, "BarcodeType")
        End Set
    End Property

    ''' <summary>
    ''' Data and DesignerData start with the same sample, so an unchanged barcode bakes to the same
    ''' text with or without a record.
    ''' </summary>
    Private _Data As String = "1234567890"
    Public Property Data() As String
        Get
            Return _Data
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(_Data, value, propertyName:="Data")
        End Set
    End Property

    Private _DesignerData As String = "1234567890"
    Public Property DesignerData() As String
        Get
            Return _DesignerData
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(_DesignerData, value, propertyName:="DesignerData")
        End Set
    End Property

    Private _Stretch As Stretch = Stretch.Uniform
    Public Property Stretch() As Stretch
        Get
            Return _Stretch
        End Get
        Set(ByVal value As Stretch)
            MyBase.Set(Of Stretch)(_Stretch, value, "Stretch")
        End Set
    End Property

    Private _Stroke As Brush = Brushes.Transparent
    Public Property Stroke() As Brush
        Get
            Return _Stroke
        End Get
        Set(ByVal value As Brush)
            MyBase.Set(Of Brush)(_Stroke, value, "Stroke")
        End Set
    End Property

    Private _Fill As Brush = Brushes.Black
    ''' <summary>
    ''' Browsable(False) keeps Fill out of property grids, so it stays black unless code sets it.
    ''' </summary>
    <Browsable(False)>
    Public Property Fill() As Brush
        Get
            Return _Fill
        End Get
        Set(ByVal value As Brush)
            MyBase.Set(Of Brush)(_Fill, value, "Fill")
        End Set
    End Property

    Public Overrides Property Category() As String
        Get
            Return "Drawing Objects"
        End Get
        Set(ByVal value As String)
            ' A barcode's category is fixed, and any assignment throws.
            Throw New InvalidOperationException("Category property can only be set for Symbol objects.")
        End Set
    End Property

    Public Overrides Function Clone() As Object
        ' Only narrows the type. The base clone already detaches handlers.
        Return DirectCast(MyBase.Clone(), Barcode)
    End Function

    Public Overrides Function Bake() As DrawingObject
        ' The cast below relies on the base Bake returning a Barcode; any other type makes
        ' DirectCast throw InvalidCastException.
        Dim bo As DrawingObject = MyBase.Bake()

        ' Designer output shows DesignerData in place of Data, so a sample appears without a
        ' data record.
        DirectCast(bo, Barcode).Data = DirectCast(bo, Barcode).DesignerData

        Return bo
    End Function

    Public Overrides Function Bake(ByVal drv As DataRowView) As DrawingObject
        Dim bo As Barcode = DirectCast(MyBase.Bake(drv), Barcode)

        ' Reads Me.Data rather than the copy's, so the original's variables and binding are
        ' evaluated while the clone keeps them.
        bo.Data = BakeInternal("Data", Me.Data, General.ToDictionary(drv))

        Return bo
    End Function

    Public Overrides Function Bake(ByVal values As Dictionary(Of String, String)) As DrawingObject
        Dim bo As Barcode = DirectCast(MyBase.Bake(values), Barcode)

        bo.Data = BakeInternal("Data", Me.Data, values)

        Return bo
    End Function

    Public Overrides Function GetVariables() As String()
        Dim v As String() = MyBase.GetVariables()
        Dim pv As String() = ExpressionEvaluator.GetVariables(Data)
        ' An upper bound of -1 makes this an empty array, so concatenating it adds no names.
        Dim sv As String() = New String(-1) {}

        ' When Data is bound, the binding's variables replace those found in the literal Data.
        If ExpressionBindings.ContainsKey("Data") Then
            pv = ExpressionEvaluator.GetVariables(ExpressionBindings("Data"))
        End If

        ' Duplicates are kept: if the base returns {"A"} and Data yields {"B","A"}, the result is
        ' {"A","B","A"}.
        Return v.Concat(pv).Concat(sv).ToArray()
    End Function
#End Region

End Class
