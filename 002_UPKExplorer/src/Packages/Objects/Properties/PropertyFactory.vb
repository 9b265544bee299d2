' Builds the view model that displays one property of a package object, choosing it from the
' runtime type of the property adapter. Create runs a fixed chain of TypeOf checks. Simple values
' and known structures get a value editor wrapped in an EditablePropertyViewModel together with
' the adapter and parent. Arrays get an array view model plus a factory that builds one editor per
' element. Adapters matching no specific kind fall through to an unsupported or plain view model.
' The dialog service and displayer are handed on to the editors and array view models whose
' constructors take them.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Core
Imports ObjectPropertyCollection = UPK.Utils.Adapters.Objects.Properties.ObjectPropertyCollection

Namespace Packages.Objects.Properties
Public Class PropertyFactory
    ''' <summary>
    ''' Branches are tested top to bottom and the first match wins, so an adapter that passes
    ''' several checks gets the earliest one; a new kind must go above any broader check it also
    ''' passes. A value of Nothing fails every TypeOf test and reaches the final Else. Every branch
    ''' constructs a new object, so the result is never Nothing.
    ''' </summary>
    Public Shared Function Create(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, dialogService As IPackageDialogService, propertyDisplayer As IDialogDisplayer) As PropertyViewModelBase
        Dim propertyVm As PropertyViewModelBase = Nothing
        If TypeOf value Is FObjectStrPropertyAdapter Then
            Dim f = DirectCast(value, FObjectStrPropertyAdapter)
            ' The editor starts from ValueString and writes edits back through UpdateStringValue.
            ' GetStringDataSize is passed as a delegate so the editor can ask the adapter for a
            ' string's data size, and Format is passed along as well.
            Dim valueVm = New ValueEditors.SimpleTypes.StringViewModel(f.ValueString, AddressOf f.UpdateStringValue, AddressOf f.GetStringDataSize, f.Format)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectIntPropertyAdapter Then
            Dim f = DirectCast(value, FObjectIntPropertyAdapter)            
            ' Scalar editors get the current value plus an update delegate bound to this adapter
            ' instance, so a change made in the editor is pushed into this property.
            Dim valueVm = New ValueEditors.SimpleTypes.IntViewModel(f.Value, AddressOf f.UpdateIntValue)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectBoolAsBytePropertyAdapter Then
            Dim f = DirectCast(value, FObjectBoolAsBytePropertyAdapter)              
            Dim valueVm = New ValueEditors.SimpleTypes.BoolAsByteViewModel(f.Value, AddressOf f.UpdateValue)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectBoolAsInt32PropertyAdapter Then
            Dim f = DirectCast(value, FObjectBoolAsInt32PropertyAdapter)              
            Dim valueVm = New ValueEditors.SimpleTypes.BoolAsInt32ViewModel(f.Value, AddressOf f.UpdateValue)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectBytePropertyAdapter Then
            Dim f = DirectCast(value, FObjectBytePropertyAdapter)              
            Dim valueVm = New ValueEditors.SimpleTypes.ByteViewModel(f.Value, AddressOf f.UpdateByteValue)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectFloatPropertyAdapter Then
            Dim f = DirectCast(value, FObjectFloatPropertyAdapter)              
            Dim valueVm = New ValueEditors.SimpleTypes.FloatViewModel(f.Value, AddressOf f.UpdateFloatValue)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FVector2D) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FVector2D))
            ' The structure branches from here through the rotator get only f.Value and no update
            ' delegate, unlike the scalar branches above.
            Dim valueVm = New ValueEditors.Structures.Vector2DViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FVector) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FVector))
            Dim valueVm = New ValueEditors.Structures.VectorViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FBox) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FBox))
            Dim valueVm = New ValueEditors.Structures.BoxViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FIntPoint) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FIntPoint))
            Dim valueVm = New ValueEditors.Structures.IntPointViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FQuat) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FQuat))
            Dim valueVm = New ValueEditors.Structures.QuatViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FMatrix) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FMatrix))
            Dim valueVm = New ValueEditors.Structures.MatrixViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FRotator) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FRotator))
            Dim valueVm = New ValueEditors.Structures.RotatorViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectStructPropertyAdapter Then
            Dim f = DirectCast(value, FObjectStructPropertyAdapter)
            ' Unrecognised structs are shown from their raw bytes. The new PropertyInfo uses the
            ' property name with the tag type as its data type and is chained to parent, so the
            ' editor has a node from which GetPath builds the full path.
            Dim valueVm = New ValueEditors.Structures.UnknownStructViewModel(f.TagType, New PropertyInfo(f.Name, f.TagType, parent), f.ValueAsBytes, propertyDisplayer)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectObjectPropertyAdapter Then
            Dim f = DirectCast(value, FObjectObjectPropertyAdapter)
            ' The callback recomputes the adapter's size against the package profile. The
            ' PropertyInfo built for this property becomes the parent node for the nested
            ' collection.
            Dim valueVm = New ValueEditors.Structures.ObjectPropertyCollectionViewModel(f.Value, New PropertyInfo(f.Name, f.TagType, parent), 
                                                                                        Sub() f.UpdateSize(f.Package.Profile), dialogService, propertyDisplayer)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectReferencePropertyAdapter Then
            Dim f = DirectCast(value, FObjectReferencePropertyAdapter)
            ' The second and fifth arguments are left as Nothing, here and in the reference-array
            ' branch below.
            Dim valueVm = New ValueEditors.SimpleTypes.ObjectReferenceViewModel(f.Value,
                                                                                Nothing,
                                                                                f.Package,
                                                                                dialogService,
                                                                                Nothing)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FColor) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FColor))
            Dim valueVm = New ValueEditors.Structures.ColorViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter(Of FLinearColor) Then
            Dim f = DirectCast(value, FObjectPropertyAdapter(Of FLinearColor))
            Dim valueVm = New ValueEditors.Structures.LinearColorViewModel(f.Value)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of ObjectItem)
            ' Each array branch passes a Function(item, p) that the array view model uses to build
            ' the editor for one element, with p as the info it supplies for that element. Object
            ' elements pass Nothing where the single object branch passes a size-update callback.
            propertyVm = New Arrays.ArrayPropertyViewModel(Of ObjectItem)(DirectCast(value, FObjectArrayPropertyAdapterBase(Of ObjectItem)), parent, Function(item, p) New ValueEditors.Structures.ObjectPropertyCollectionViewModel(item.Properties, p, Nothing, dialogService, propertyDisplayer), propertyDisplayer)
        ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of ObjectReference)
            ' Elements expose only an adapter, so the package comes from the enclosing array
            ' adapter value.
            propertyVm = New Arrays.ArrayPropertyViewModel(Of ObjectReference)(DirectCast(value, FObjectArrayPropertyAdapterBase(Of ObjectReference)), parent, Function(item, p) New ValueEditors.SimpleTypes.ObjectReferenceViewModel(item.Adapter, Nothing, value.Package, dialogService, Nothing), propertyDisplayer)
        ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of NameReference)
            ' Name elements write back through their own adapter's Update and start from the
            ' element's ValueString.
            propertyVm = New Arrays.ArrayPropertyViewModel(Of NameReference)(DirectCast(value, FObjectArrayPropertyAdapterBase(Of NameReference)), parent, Function(item, p) New ValueEditors.SimpleTypes.NameViewModel(item.Adapter, AddressOf item.Adapter.Update, item.ValueString, dialogService), propertyDisplayer)
        ElseIf TypeOf value Is FObjectFixedSizeArrayPropertyAdapter(Of ByteArray)
            ' Fixed-size byte array elements are each shown as raw data through the package, with
            ' the element's bytes.
            propertyVm = New Arrays.ArrayPropertyViewModel(Of ByteArray)(DirectCast(value, FObjectFixedSizeArrayPropertyAdapter(Of ByteArray)), parent, Function(item, p) New ValueEditors.Structures.UnknownDataViewModel(value.Package, p, item.ValueAsBytes, propertyDisplayer), propertyDisplayer)
        ElseIf TypeOf value Is FObjectArrayPropertyAdapter
            ' The non-generic array adapter gets a dedicated byte array view model and is checked
            ' only after all the generic array branches.
            propertyVm = New Arrays.ByteArrayPropertyViewModel(DirectCast(value, FObjectArrayPropertyAdapter), parent, propertyDisplayer)
        ElseIf TypeOf value Is FObjectByteAsEnumPropertyAdapter1
            Dim f = DirectCast(value, FObjectByteAsEnumPropertyAdapter1)
            ' The editor gets two separate write paths: EnumType.Update for the enum type
            ' reference and UpdateByteValue for the stored byte.
            Dim valueVm = New ValueEditors.SimpleTypes.EnumWithByteViewModel(f.EnumType, f.TagType, f.Value, AddressOf f.EnumType.Update, AddressOf f.UpdateByteValue, dialogService)
            
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectByteAsEnumPropertyAdapter8
            Dim f = DirectCast(value, FObjectByteAsEnumPropertyAdapter8)
            ' Both the enum type and the value are name references, and each is updated through
            ' its own Update. TagType and ValueString supply the initial display.
            Dim valueVm = New ValueEditors.SimpleTypes.EnumWithNameViewModel(f.EnumType, AddressOf f.EnumType.Update, f.Value, AddressOf f.Value.Update, f.TagType, f.ValueString, dialogService)
            
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectByteAsNamePropertyAdapter
            Dim f = DirectCast(value, FObjectByteAsNamePropertyAdapter)
            ' Byte properties stored as names use the same name editor as plain name properties
            ' below.
            Dim valueVm = New ValueEditors.SimpleTypes.NameViewModel(f.Value, AddressOf f.Value.Update, f.ValueString, dialogService)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectNamePropertyAdapter Then
            Dim f = DirectCast(value, FObjectNamePropertyAdapter)
            Dim valueVm = New ValueEditors.SimpleTypes.NameViewModel(f.Value, AddressOf f.Value.Update, f.ValueString, dialogService)
            propertyVm = New EditablePropertyViewModel(f, parent, valueVm)
        ElseIf TypeOf value Is FObjectPropertyAdapter
            ' Adapters that reach this branch matched none of the specific kinds above. They are
            ' wrapped as unsupported, with the displayer passed along.
            propertyVm = New Objects.Properties.UnsupportedPropertyViewModel(DirectCast(value, FObjectPropertyAdapter), parent, propertyDisplayer)
        Else
            ' Anything else gets a plain PropertyViewModel with no value editor.
            propertyVm = New Objects.Properties.PropertyViewModel(value, parent)
        End If        
        Return propertyVm
    End Function
End Class
End Namespace
