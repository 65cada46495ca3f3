' Builds items in an ActiveX property grid from enum members: each helper passes the member to
' pDsLocalize for the caption and description, and stores the member's numeric value as the item
' Id. Categories come first, through AddCategory or AddSubCategory. The property helpers then
' append to the category at index Categories.Count, so the order of calls decides which category a
' property lands in. GetProperty later finds an item by the same enum member, turned into the same
' Id. The enum values used as titles therefore act as the grid's lookup keys and should not
' repeat.
Option Compare Binary
Option Explicit On
Option Strict On


Friend Module modProperyGrid

    ''' <summary>
    ''' Adds a top-level category that starts expanded. Its Id is the numeric value of Title, which
    ''' is what lets GetProperty find it later.
    ''' </summary>
    Public Function AddCategory(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, ByVal Title As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.AddCategory(pDsLocalize.GetString(Title))
        ' Every enum stores its value in the instance field value__, so reading that field by
        ' reflection gives the underlying number for any enum type. For a member equal to 5003, Id
        ' becomes 5003. CInt throws an OverflowException if an enum based on Long holds a value
        ' outside the Integer range.
        Item.Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = True

        AddCategory = Item
    End Function

    ''' <summary>
    ''' Same as the overload above, except that the caller decides whether the category starts
    ''' expanded.
    ''' </summary>
    Public Function AddCategory(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, ByVal Title As System.Enum, ByVal Expanded As Boolean) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.AddCategory(pDsLocalize.GetString(Title))
        Item.Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = Expanded

        AddCategory = Item
    End Function

    ''' <summary>
    ''' Text-titled category: the string is passed straight to the localizer as the lookup key.
    ''' Every text-titled item gets Id 0, so such items cannot be told apart by Id.
    ''' </summary>
    Public Function AddCategory(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, ByVal Title As String) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.AddCategory(pDsLocalize.GetString(Title))
        ' A text title has no enum number behind it, so the item keeps Id 0.
        Item.Id = 0
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = True

        AddCategory = Item
    End Function

    ''' <summary>
    ''' Text-titled category whose expanded state the caller chooses; it also gets Id 0.
    ''' </summary>
    Public Function AddCategory(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, ByVal Title As String, ByVal Expanded As Boolean) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.AddCategory(pDsLocalize.GetString(Title))
        Item.Id = 0
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = Expanded

        AddCategory = Item
    End Function

    ''' <summary>
    ''' Nests a category inside Category instead of at the top level. The property helpers below
    ''' still append to PropertyGrid.Categories, not to the item returned here.
    ''' </summary>
    Public Function AddSubCategory(ByVal Category As XtremePropertyGrid.PropertyGridItem, ByVal Title As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = Category.AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemCategory, pDsLocalize.GetString(Title))
        Item.Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = True

        AddSubCategory = Item
    End Function

    ''' <summary>
    ''' Enum-titled subcategory whose expanded state the caller sets.
    ''' </summary>
    Public Function AddSubCategory(ByVal Category As XtremePropertyGrid.PropertyGridItem, ByVal Title As System.Enum, ByVal Expanded As Boolean) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = Category.AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemCategory, pDsLocalize.GetString(Title))
        Item.Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = Expanded

        AddSubCategory = Item
    End Function

    ''' <summary>
    ''' Text-titled subcategory; like the text-titled categories, it gets Id 0.
    ''' </summary>
    Public Function AddSubCategory(ByVal Category As XtremePropertyGrid.PropertyGridItem, ByVal Title As String) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = Category.AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemCategory, pDsLocalize.GetString(Title))
        Item.Id = 0
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = True

        AddSubCategory = Item
    End Function

    ''' <summary>
    ''' Text-titled subcategory with caller-chosen expansion and Id 0.
    ''' </summary>
    Public Function AddSubCategory(ByVal Category As XtremePropertyGrid.PropertyGridItem, ByVal Title As String, ByVal Expanded As Boolean) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = Category.AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemCategory, pDsLocalize.GetString(Title))
        Item.Id = 0
        Item.Description = pDsLocalize.GetDescription(Title)
        Item.Expanded = Expanded

        AddSubCategory = Item
    End Function

    ''' <summary>
    ''' Generic adder: the caller picks the item type, and Value goes to the grid as is. A category
    ''' must already exist, because the item goes under the one at index Categories.Count. Here the
    ''' description is the localized title text, not the GetDescription text that most other helpers
    ''' use.
    ''' </summary>
    Public Function AddProperty(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                ByVal Type As XtremePropertyGrid.PropertyItemType, _
                                ByVal Title As System.Enum, _
                                ByVal Value As Object) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(Type, pDsLocalize.GetString(Title), Value)
        Item.Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
        Item.Description = pDsLocalize.GetString(Title)

        AddProperty = Item
    End Function

    ''' <summary>
    ''' Text item with both an edit box and an expand button. It is built exactly like
    ''' AddPropertyFile, so code handling these items has to tell the two kinds apart by Id.
    ''' </summary>
    Public Function AddPropertyFolder(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                      ByVal Title As System.Enum, _
                                      ByVal Value As Object) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemString, pDsLocalize.GetString(Title), Value)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
            .Flags = XtremePropertyGrid.PropertyItemFlags.ItemHasEdit Or XtremePropertyGrid.PropertyItemFlags.ItemHasExpandButton
        End With

        AddPropertyFolder = Item
    End Function

    ''' <summary>
    ''' Same construction as AddPropertyFolder: a text item with an edit box and an expand button,
    ''' keyed by the value of Title.
    ''' </summary>
    Public Function AddPropertyFile(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                    ByVal Title As System.Enum, _
                                    ByVal Value As Object) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemString, pDsLocalize.GetString(Title), Value)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
            .Flags = XtremePropertyGrid.PropertyItemFlags.ItemHasEdit Or XtremePropertyGrid.PropertyItemFlags.ItemHasExpandButton
        End With

        AddPropertyFile = Item
    End Function


    ''' <summary>
    ''' Editable drop-down over the members of Value's enum type. The item holds text, not a number:
    ''' the current value is the localized name of Value, and the list holds the localized name of
    ''' every member, in the order Enum.GetValues returns them. Because ItemHasEdit is set, the user
    ''' may also type text that matches no list entry. Reading the value back therefore means
    ''' matching localized text, not an enum number.
    ''' </summary>
    Public Function AddPropertyCombo(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                     ByVal Title As System.Enum, _
                                     ByVal Value As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem
        Dim ItemValue As Object

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemString, pDsLocalize.GetString(Title), pDsLocalize.GetString(Value))
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
            .Flags = XtremePropertyGrid.PropertyItemFlags.ItemHasEdit Or XtremePropertyGrid.PropertyItemFlags.ItemHasComboButton

            With .Constraints
                For Each ItemValue In [Enum].GetValues(Value.GetType)
                    ' ToString on a boxed enum member gives its name, so a member named Left
                    ' yields the key "Left", which is then localized. Value only supplies the enum
                    ' type; every member gets listed.
                    .Add(pDsLocalize.GetString(ItemValue.ToString))
                Next
            End With
        End With

        AddPropertyCombo = Item
    End Function

    ''' <summary>
    ''' Boolean item. AddChildItem returns the general item type, so CType narrows it to
    ''' PropertyGridItemBool and throws InvalidCastException if the returned object is of another
    ''' type.
    ''' </summary>
    Public Function AddPropertyBoolean(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                       ByVal Title As System.Enum, ByVal Value As Boolean) As XtremePropertyGrid.PropertyGridItemBool
        Dim Item As XtremePropertyGrid.PropertyGridItemBool

        Item = CType(PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemBool, pDsLocalize.GetString(Title), Value), XtremePropertyGrid.PropertyGridItemBool)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
        End With

        AddPropertyBoolean = Item
    End Function

    ''' <summary>
    ''' Color item, narrowed to PropertyGridItemColor the same way as the boolean one; Value goes to
    ''' the grid unchanged.
    ''' </summary>
    Public Function AddPropertyColor(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                     ByVal Title As System.Enum, _
                                     ByVal Value As XtremePropertyGrid.PropertyGridItemColorEditor) As XtremePropertyGrid.PropertyGridItemColor
        Dim Item As XtremePropertyGrid.PropertyGridItemColor

        Item = CType(PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemColor, pDsLocalize.GetString(Title), Value), XtremePropertyGrid.PropertyGridItemColor)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
        End With

        AddPropertyColor = Item
    End Function

    ''' <summary>
    ''' Plain text item with no buttons. As in AddProperty, its description is the localized title
    ''' rather than the GetDescription text.
    ''' </summary>
    Public Function AddPropertyString(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                      ByVal Title As System.Enum, _
                                      ByVal Value As Object) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemString, pDsLocalize.GetString(Title), Value)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetString(Title)
        End With

        AddPropertyString = Item
    End Function

    ''' <summary>
    ''' Numeric item holding Value; its Id and description come from Title, as in the other
    ''' enum-based helpers.
    ''' </summary>
    Public Function AddPropertyNumber(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                      ByVal Title As System.Enum, _
                                      ByVal Value As Object) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemNumber, pDsLocalize.GetString(Title), Value)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
        End With

        AddPropertyNumber = Item
    End Function

    ''' <summary>
    ''' Shows the same text value and localized list as AddPropertyCombo, but only
    ''' ItemHasComboButton is set, so the item carries no edit flag.
    ''' </summary>
    Public Function AddPropertyList(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                    ByVal Title As System.Enum, _
                                    ByVal Value As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem
        Dim ItemValue As Object

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemString, pDsLocalize.GetString(Title), pDsLocalize.GetString(Value))
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
            .Flags = XtremePropertyGrid.PropertyItemFlags.ItemHasComboButton
            With .Constraints
                For Each ItemValue In [Enum].GetValues(Value.GetType)
                    .Add(pDsLocalize.GetString(ItemValue.ToString))
                Next
            End With
        End With

        AddPropertyList = Item
    End Function

    ''' <summary>
    ''' Option-type item whose value is the enum member itself. Each constraint pairs a localized
    ''' member name with the member's number, read through value__ as for Ids.
    ''' </summary>
    Public Function AddPropertyOption(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                      ByVal Title As System.Enum, ByVal Value As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem    'QUESTO TIPO DI PROPRIETA' NON E' AUSPICATO PER L'UTILIZZO
        'IN QUANTO VISUALIZZA SOLO L'ELENCO CON LE OPZIONI NON MOSTRANDO IL VALORE.
        Dim ItemValue As Object

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemOption, pDsLocalize.GetString(Title), Value)
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)

            With .Constraints
                For Each ItemValue In [Enum].GetValues(Value.GetType)
                    .Add(pDsLocalize.GetString(ItemValue.ToString), CInt(ItemValue.GetType.GetField("value__").GetValue(ItemValue)))
                Next
            End With
        End With
        AddPropertyOption = Item
    End Function

    ''' <summary>
    ''' Enum-type item that stores numbers, unlike the combo and list helpers. The item value is
    ''' Value's underlying number, and each constraint pairs a localized name with its number. If
    ''' Value is a member worth 2, the item starts at 2, matching the list entry whose number is 2.
    ''' </summary>
    Public Function AddPropertyEnum(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                    ByVal Title As System.Enum, ByVal Value As System.Enum) As XtremePropertyGrid.PropertyGridItem
        Dim Item As XtremePropertyGrid.PropertyGridItem
        Dim ItemValue As Object

        Item = PropertyGrid.Categories(PropertyGrid.Categories.Count).AddChildItem(XtremePropertyGrid.PropertyItemType.PropertyItemEnum, pDsLocalize.GetString(Title), CInt(Value.GetType.GetField("value__").GetValue(Value)))
        With Item
            .Id = CInt(Title.GetType.GetField("value__").GetValue(Title))
            .Description = pDsLocalize.GetDescription(Title)
            .Flags = XtremePropertyGrid.PropertyItemFlags.ItemHasComboButton
            With .Constraints
                For Each ItemValue In [Enum].GetValues(Value.GetType)
                    .Add(pDsLocalize.GetString(ItemValue.ToString), CInt(ItemValue.GetType.GetField("value__").GetValue(ItemValue)))
                Next
            End With
        End With
        AddPropertyEnum = Item
    End Function

    ''' <summary>
    ''' Looks an item up by the number behind Id, using the same conversion the adders use for Ids.
    ''' After a property is added with a Title worth 5003, asking for that same member calls
    ''' FindItem(5003).
    ''' </summary>
    Public Function GetProperty(ByRef PropertyGrid As AxXtremePropertyGrid.AxPropertyGrid, _
                                     ByVal Id As System.Enum) As XtremePropertyGrid.PropertyGridItem

        GetProperty = PropertyGrid.FindItem(CInt(Id.GetType.GetField("value__").GetValue(Id)))
    End Function
End Module
