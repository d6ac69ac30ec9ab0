''' <summary>
''' Groups the enumerations of the FormElementsBid form class: ExitCodes, which names exit codes
''' from None through ExplodeWall, a private ModificationModes set, and the public WorkMode set. All
''' of them carry explicit Integer values starting at zero, so any code that stores or compares
''' these numbers depends on them staying fixed.
''' </summary>
Friend Class FormElementsBid

    Friend Enum ExitCodes As Integer
        None = 0
        AdjustView = 1
        PickElement = 2
        Configuration = 3
        AnalyseAreas = 4
        ChooseCategory = 5
        Changed = 6
        AnalyseQuantities = 7
        ConfigureGrouping = 8
        InsertComponents = 9
        RoomNumbering = 10
        SpaceNumbering = 11
        SetAreaName = 12
        SetAreaNumber = 13
        BackToEnergy = 14
        CalculateThermalLossParameters = 15
        Loading = 16
        ReplaceWindowWithWindow = 17
        ReplaceCurtWallWithWindow = 18
        ReplaceDoorWithDoor = 19
        ModifyWindowAssembly = 20
        ModifyDoorAssembly = 21
        AddWindowToCurtainWall = 22
        ResizeAssemblyByWindow = 23
        ResizeWindowByAssembly = 24
        DataInit = 25
        ExplodeWall = 26
    End Enum

    Private Enum ModificationModes As Integer
        None = 0
        ChangeValues = 1
        ChangeMaterial = 2
        ChangeFamilyType = 3
        ChangeEnergyGroup = 4
    End Enum

    Public Enum WorkMode As Integer
        Normal = 0
        FromAnalyseEnergy = 1
        ModifyEnergy = 2
    End Enum

End Class
