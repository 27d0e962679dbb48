Imports System.Dynamic
Imports FendaLin.Basic
Imports Xunit

Public Class DynamicTests
    ''' <summary>
    ''' A record "Name Age" built by CreateDynamic, read and written by name through its
    ''' box, an absent field read as Nothing; an array of three values read by index and length.
    ''' </summary>
    <Fact>
    Public Sub RecordAndArrayBuiltByCreateDynamic()
        Dim bridge As New Bridge
        Dim factoryimpl As NetFactoryImpl = bridge.Factory.FactoryImpl

        Dim record As NetBoxImpl = factoryimpl.CreateDynamic("Name Age", {bridge.Box("Ann"), bridge.Box(41)})
        Assert.True(record.IsDynamic())
        Assert.Equal("Ann", record.GetDynamicField("Name").GetValueRaw())
        Assert.Equal(41, record.GetDynamicField("age").GetValueRaw())
        record.SetDynamicField("Age", bridge.Box(42))
        Assert.Equal(42, record.GetDynamicField("Age").GetValueRaw())
        Assert.Null(record.GetDynamicField("Height"))
        Assert.Equal("Name" & vbCrLf & "Age" & vbCrLf, record.GetDynamicNames())
        Assert.Equal("{Name=Ann, Age=42}", record.ToString())

        Dim arr As NetBoxImpl = factoryimpl.CreateDynamic(Nothing, {bridge.Box(1), bridge.Box("two"), bridge.Box(3.5)})
        Assert.True(arr.IsDynamic())
        Assert.Equal(3, arr.GetDynamicLength())
        Assert.Equal("two", arr.GetDynamicIndexed(1).GetValueRaw())
        Assert.Equal(3.5, arr.GetDynamicIndexed(2).GetValueRaw())
        Assert.Equal("{1, two, 3.5}", arr.ToString())
    End Sub

    ''' <summary>
    ''' A .NET ExpandoObject in a box: its names, its fields read and written by name, and
    ''' GetDynamic's record copy of it, in which names ignore case and absent ones read as Nothing.
    ''' </summary>
    <Fact>
    Public Sub ExpandoObjectNamesAndFields()
        Dim bridge As New Bridge
        Dim expando As New ExpandoObject
        Dim dict As IDictionary(Of String, Object) = expando
        dict("Name") = "Ann"
        dict("Age") = 41
        Dim boximpl As NetBoxImpl = bridge.Box(expando)
        Assert.True(boximpl.IsDynamic())
        Assert.Equal("Name" & vbCrLf & "Age" & vbCrLf, boximpl.GetDynamicNames())
        Assert.Equal("Ann", boximpl.GetDynamicField("Name").GetValueRaw())
        boximpl.SetDynamicField("Town", bridge.Box("Oslo"))
        Assert.Equal("Oslo", dict("Town"))

        Dim record As NetBoxImpl = boximpl.GetDynamic()
        Assert.Equal("{Name=Ann, Age=41, Town=Oslo}", record.ToString())
        Assert.Equal(41, record.GetDynamicField("AGE").GetValueRaw())
        Assert.Null(record.GetDynamicField("Height"))
    End Sub

    Public Structure Spot
        Public X As Integer
        Public Property Y As Integer
        Public WriteOnly Property Z As Integer
            Set(ByVal value As Integer)
            End Set
        End Property
        Public Shared Origin As Spot
    End Structure

    ''' <summary>
    ''' A structure is flattened by WrapObject into a record of its public instance fields, then
    ''' properties, through GetDynamic and as a value given to CreateDynamic; the structure itself
    ''' is not dynamic and has no names.
    ''' </summary>
    <Fact>
    Public Sub StructureFlattenedIntoARecord()
        Dim bridge As New Bridge
        Dim spotbox As NetBoxImpl = bridge.Box(New Spot With {.X = 3, .Y = 4})
        Assert.False(spotbox.IsDynamic())
        Assert.Null(spotbox.GetDynamicNames())
        Dim record As NetBoxImpl = spotbox.GetDynamic()
        Assert.True(record.IsDynamic())
        Assert.Equal("{X=3, Y=4}", record.ToString())

        Dim arr As NetBoxImpl = bridge.Factory.FactoryImpl.CreateDynamic(Nothing, {spotbox})
        Assert.Equal(4, arr.GetDynamicIndexed(0).GetDynamicField("Y").GetValueRaw())
    End Sub

    ''' <summary>
    ''' The host's IsDynamicAllowed rule, given through GetInitData, is asked with the value's type
    ''' and the member's name, and refuses reads, writes, indexes and Length of a dynamic value.
    ''' </summary>
    <Fact>
    Public Sub RefusedDynamicCall()
        Dim bridge As New Bridge
        Dim factoryimpl As NetFactoryImpl = bridge.Factory.FactoryImpl
        Dim asked As New List(Of String)
        DirectCast(factoryimpl.GetInitData(), Hashtable)("IsDynamicAllowed") =
            New Func(Of Type, String, Boolean)(Function(t, name)
                                                   asked.Add(t.Name & "." & name)
                                                   Return name = "Age"
                                               End Function)
        Dim record As NetBoxImpl = factoryimpl.CreateDynamic("Name Age", {bridge.Box("Ann"), bridge.Box(41)})
        Assert.Equal(41, record.GetDynamicField("Age").GetValueRaw())
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() record.GetDynamicField("Name"))
        Assert.Equal("Dynamic method call not allowed.", ex.Message)
        Assert.Throws(Of Exception)(Sub() record.SetDynamicField("Name", bridge.Box("Bo")))

        Dim arr As NetBoxImpl = factoryimpl.CreateDynamic(Nothing, {bridge.Box(1)})
        Assert.Throws(Of Exception)(Function() arr.GetDynamicIndexed(0))
        Assert.Throws(Of Exception)(Function() arr.GetDynamicLength())
        Assert.Equal({"_DynamicStructure.Age", "_DynamicStructure.Name", "_DynamicStructure.Name",
                      "_DynamicArray.", "_DynamicArray.Length"}, asked)
    End Sub
End Class
