Imports Autodesk.Revit
Imports Autodesk.Revit.DB


Module setupUpdater

    Public Sub setUpUpdater()

        Try
            'Create updater if not already created. 
            Dim updater = New KNTagsUpdater()

            'Register updater object in Revit environment.Note that if you try to register an updater 
            'that has already been registered the Revit API throws an exception, so check if it is registered
            Dim updaterId As UpdaterId = updater.GetUpdaterId()
            ' Registering an updater twice throws, so this check makes repeat calls harmless;
            ' triggers are added only on first registration.
            If False = UpdaterRegistry.IsUpdaterRegistered(updaterId) Then
                UpdaterRegistry.RegisterUpdater(updater, True)
                ' Optional means documents changed by this updater open without a warning where it
                ' is not installed.
                UpdaterRegistry.SetIsUpdaterOptional(updaterId, True)
                Dim keynoteTagsFilter As ElementFilter
                keynoteTagsFilter = New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags)

                ' Fires only when elements of this category are added, never when existing ones
                ' are edited.
                UpdaterRegistry.AddTrigger(updaterId, keynoteTagsFilter, Element.GetChangeTypeElementAddition())
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


End Module
