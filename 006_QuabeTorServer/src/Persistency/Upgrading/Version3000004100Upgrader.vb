' Upgrades the repository's stored data from the 3000003100 entity model to the 3000004100 model
' in one transaction. Upgrade runs a SQL script, strips an obsolete property from alerts and adds
' a SqlConfiguration root entity. It then calls three private helpers; each loads reports,
' rewrites their nested component entities in memory and persists the whole report through the new
' model. Only after every data change are indices and references rebuilt, the version number
' written and the transaction committed. Any exception rolls the whole transaction back and is
' rethrown, so a failed run leaves the stored version number unchanged.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
	Friend Class Version3000004100Upgrader
		Inherits VersionSpecificRepositoryUpgrader

#Region "Internal Methods"

		''' <summary>
		''' Runs the complete upgrade. The steps are ordered so that the rebuild and the version
		''' stamp happen last, after every entity has reached its new shape.
		''' </summary>
		Friend Shared Sub Upgrade()
			Dim repository As AbstractRepository = Nothing
			Dim previousEntityModel As UpgraderEntityModel = Nothing
			Dim newEntityModel As UpgraderEntityModel = Nothing

			Dim sqlConfiguration As AbstractRootEntity = Nothing

			repository = New AbstractRepository(RuntimeContext.RepositoryPath)
			' The previous model only supplies the list of root entity types for the rebuild loop;
			' every Persist, RebuildIndices and RebuildReferences call goes through the new model.
			previousEntityModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3000003100_xml)
			newEntityModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3000004100_xml)

			' The write context is disposed at End Using, also when the Catch block rethrows, so
			' it is released before the exception reaches the caller.
			Using repository.CreateExclusiveWriteContext()
				repository.BeginTransaction()
				Try
					'Create the new SqlConfiguration root entities
					'Part of notifications and escalations
					repository.ExecuteSql(My.Resources.BaseResources.Sql_Version3000004100RepositoryUpgrader_01_sql)

					'Get all Alert entities and remove the property LastTriggerDateTimeUtc, not needed any more
					'Part of notifications and escalations
					For Each alert As AbstractRootEntity In repository.QueryEntities("Alert")
						' Removing the property only changes the in-memory entity; the Persist
						' call below writes the alert back in the shape of the new model.
						alert.RemoveProperty("LastTriggerDateTimeUtc")
						'Persist the alert to the repository
						newEntityModel.Persist(alert, repository)
					Next

					' A fresh SqlConfiguration entity is created and persisted without setting any
					' properties here.
					sqlConfiguration = New AbstractRootEntity("SqlConfiguration")
					newEntityModel.Persist(sqlConfiguration, repository)

					'Upgrade the report table style settings to cell settings
					UpgradeTableStyleSettingsToCellSettings(repository, newEntityModel)

					'Remove the HorizontalAxisMinValue from the MSO chart settings
					UpgradeMsoChartSettings(repository, newEntityModel)

					'Umbenennung der Excluision Behaviors
					UpgradeMicrosoftExcelExclusionBehaviorsSettings(repository, newEntityModel)

					'Build Indizes
					For Each rootEntityTypeName In previousEntityModel.RootEntityTypeNames
						' Every entity of each root type listed in the previous model is revisited
						' after the helpers have run, so the rebuilt indices and references
						' reflect the final upgraded data. Indices are rebuilt before references
						' for each entity.
						For Each rootEntity In repository.QueryEntities(rootEntityTypeName)
							newEntityModel.RebuildIndices(rootEntity, repository)
							newEntityModel.RebuildReferences(rootEntity, repository)
						Next
					Next


					'Update the version number
					repository.SetVersionNumber(3000004100L)

					'Commit the transaction
					repository.CommitTransaction()
				Catch ex As Exception
					' The warning is logged before the rollback; the bare Throw passes the
					' original exception and stack trace on to the caller.
					LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
					repository.RollbackTransaction()
					Throw
				End Try
			End Using
		End Sub

#End Region

#Region "Private Methods"

		''' <summary>
		''' Replaces the old per-table styling properties (StylingMode,
		''' CustomStyleApplicationSettings, CustomStyleApplicationSettingsByCellType) of table
		''' elements with a CellSettings child list. The list holds one entry for all cells,
		''' preceded by one entry for each cell type that needs its own style.
		''' </summary>
		Private Shared Sub UpgradeTableStyleSettingsToCellSettings(pRepository As AbstractRepository, pNewEntityModel As UpgraderEntityModel)
			Dim allComponents As AbstractComponentEntityList = New AbstractComponentEntityList()
			Dim reportElementTableDataCellSettings As AbstractComponentEntity = Nothing
			Dim styleApplicationSettings As AbstractComponentEntity = Nothing
			Dim exportSettings As AbstractComponentEntity = Nothing
			Dim newCellSettings As AbstractComponentEntity = Nothing
			Dim cellsettingsList As AbstractComponentEntityList = Nothing

			' Only these five report types are searched for table elements.
			For Each rootEntityTypeName In New String() {
				"CsvReport",
				"HtmlReport",
				"MicrosoftExcelReport",
				"MicrosoftPowerPointReport",
				"MicrosoftWordReport"
				}
				For Each report As AbstractRootEntity In pRepository.QueryEntities(rootEntityTypeName)

					' The same list object is reused for every report, so it is cleared first and
					' each report handles only its own tables.
					allComponents.Clear()

					'Sammle alle Komponentent zusammen
					For Each element As AbstractEntity In report.GetChildEntityList("Elements").Entities
						If element.EntityTypeName = "TableReportElement" Then
							allComponents.Add(element)
						End If
					Next
					' Tables inside element groups are collected too, one group level deep.
					For Each elementGroup As AbstractEntity In report.GetChildEntityList("ElementGroups").Entities
						For Each element As AbstractEntity In elementGroup.GetChildEntityList("Elements").Entities
							If element.EntityTypeName = "TableReportElement" Then
								allComponents.Add(element)
							End If
						Next
					Next
					' A report without any table element is skipped and not persisted.
					If allComponents.Count = 0 Then Continue For

					'Alle Table Components Updatem

					For Each component As AbstractComponentEntity In allComponents
						' Only tables that still carry StylingMode are converted; a table without
						' it is left as it is, and its report is still persisted.
						With component
							'ist noch die Komponente 2023.1.8?
							If .HasProperty("StylingMode") Then
								' Creates the new CellSettings list. The entries built below are
								' added through cellsettingsList rather than set on the component
								' directly.
								.SetChildEntityList(New ChildAbstractEntityList("CellSettings", False))
								cellsettingsList = CType(.GetChildEntityList("CellSettings").Entities, AbstractComponentEntityList)
								'1nd CellSettings
								reportElementTableDataCellSettings = New AbstractComponentEntity("TableReportElementDataTableCellSettings")
								' Every converted table gets this catch-all entry, whatever its
								' styling mode was.
								reportElementTableDataCellSettings.SetPropertyValue("Selector", CByte(ReportElementTableDataCellSettingsSelector.AllCells))
								' Maps the old mode to an application mode: 0 gives DontUseStyles,
								' 1 gives UseReportSettings, 2 follows the nested
								' CustomStyleApplicationSettings and 3 expands per cell type. For
								' any other value the all-cells entry gets no
								' StyleApplicationSettings but is still added and the old
								' properties are still removed.
								Select Case .GetPropertyValueAs(Of Byte)("StylingMode")
									Case 0 'Styleverwendung deaktiviert
										'StyleApplicationSettings
										styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
										styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.DontUseStyles))
										reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)

									Case 1 'Reporteinstellung verwenden
										'StyleApplicationSettings
										styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
										styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseReportSettings))
										reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)

									Case 2 'Benutzerdefinierte Styles verwenden
										' Mode 2 reads its real choice from the old
										' CustomStyleApplicationSettings entity, so that entity
										' must exist; a missing one would fail on the next line
										' and roll back the whole upgrade.
										exportSettings = CType(.GetPropertyValue("CustomStyleApplicationSettings"), AbstractComponentEntity)
										Select Case exportSettings.GetPropertyValueAs(Of Byte)("ApplicationMode")
											Case 0 'Die bedingte Formatierung der einzelnen Zellen ignorieren und keine Styles anwenden.
												'StyleApplicationSettings
												styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
												styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.DontUseStyles))
												reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
											Case 1 'Zellformatierung verwenden. Insofern nicht vorhanden, wird der Text wie im Report eingestellt (Standard: Schwarz, Regular), formatiert.
												'StyleApplicationSettings
												styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
												styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseReportSettings))
												reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
											Case 2
												'StyleApplicationSettings
												styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
												styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseCustomStyle))
												' The style referenced by the old settings is
												' carried over unchanged into the new settings
												' entity.
												styleApplicationSettings.SetPropertyValue("CustomStyle", exportSettings.GetPropertyValueAs(Of AbstractEntity)("CustomStyle"))
												reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
											Case 3 'Zellformatierung verwenden. Insofern nicht vorhanden, wird die Formatierung gemäß dem vorgegebenen Global Style formatiert.
												'StyleApplicationSettings
												styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
												styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseGlobalStyle))
												' As with the custom style above, the referenced
												' global style is moved across as it is.
												styleApplicationSettings.SetPropertyValue("GlobalStyle", exportSettings.GetPropertyValueAs(Of AbstractEntity)("GlobalStyle"))
												reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
										End Select
									' Cell-wise mode: the all-cells entry falls back to the report
									' settings, and each cell type with its own setting gets an
									' extra entry in front of it.
									Case 3 'Zellenweise Einstellungen verwenden
										styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
										styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseReportSettings))
										reportElementTableDataCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
										' The loop reads exactly ten entries, indexes 0 to 9, from
										' the old per-cell-type list. Fewer entries would throw
										' and roll back the whole upgrade. The index serves both
										' as the selector cell type byte and as the name suffix.
										For i As Int16 = 0 To 9
											Dim customCellSettings As AbstractEntity = .GetChildEntityList("CustomStyleApplicationSettingsByCellType").Entities(i)
											Select Case customCellSettings.GetPropertyValueAs(Of Byte)("ApplicationMode")
												Case 0
													'2nd CellSettings
													newCellSettings = New AbstractComponentEntity("TableReportElementDataTableCellSettings")
													' For example, if cell type 4 has mode 2, the entry
													' is named "Custom Settings 4", its
													' SelectorCellTypes is the single byte 4, and it
													' uses that cell type's custom style.
													newCellSettings.SetPropertyValue("Name", "Custom Settings " & i.ToString)
													newCellSettings.SetPropertyValue("Selector", CByte(ReportElementTableDataCellSettingsSelector.SpecificCellTypes))
													newCellSettings.SetPropertyValue("SelectorCellTypes", New Byte() {CByte(i)})
													'StyleApplicationSettings
													styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
													styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.DontUseStyles))
													newCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
													'Zur Liste hinzufügen
													cellsettingsList.Add(newCellSettings)
												Case 1 'In den Report geschriebene Konfiguration verwenden.
													' Continue For moves on to the next cell type
													' without adding an entry, so that type is covered
													' only by the all-cells entry with
													' UseReportSettings.
													Continue For
												Case 2 'Benutzerdefinierten Zellstyleablauf verwenden.
													'2nd CellSettings
													newCellSettings = New AbstractComponentEntity("TableReportElementDataTableCellSettings")
													newCellSettings.SetPropertyValue("Name", "Custom Settings " & i.ToString)
													newCellSettings.SetPropertyValue("Selector", CByte(ReportElementTableDataCellSettingsSelector.SpecificCellTypes))
													newCellSettings.SetPropertyValue("SelectorCellTypes", New Byte() {CByte(i)})
													'StyleApplicationSettings
													styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
													styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseCustomStyle))
													styleApplicationSettings.SetPropertyValue("CustomStyle", customCellSettings.GetPropertyValueAs(Of AbstractComponentEntity)("CustomStyle"))
													newCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
													'Zur Liste hinzufügen
													cellsettingsList.Add(newCellSettings)
												' Global style per cell type. As with cases 0 and 2,
												' the new entry is added before the all-cells entry,
												' so the all-cells entry always ends up last in the
												' list.
												Case 3 'Globalen Zellstyle verwenden.
													'2nd CellSettings
													newCellSettings = New AbstractComponentEntity("TableReportElementDataTableCellSettings")
													newCellSettings.SetPropertyValue("Name", "Custom Settings " & i.ToString)
													newCellSettings.SetPropertyValue("Selector", CByte(ReportElementTableDataCellSettingsSelector.SpecificCellTypes))
													newCellSettings.SetPropertyValue("SelectorCellTypes", New Byte() {CByte(i)})
													'StyleApplicationSettings
													styleApplicationSettings = New AbstractComponentEntity("DataTableCellStyleApplicationSettings")
													styleApplicationSettings.SetPropertyValue("ApplicationMode", CByte(DataTableCellStyleApplicationMode.UseGlobalStyle))
													styleApplicationSettings.SetPropertyValue("GlobalStyle", customCellSettings.GetPropertyValueAs(Of AbstractRootEntity)("GlobalStyle"))
													newCellSettings.SetPropertyValue("StyleApplicationSettings", styleApplicationSettings)
													'Zur Liste hinzufügen
													cellsettingsList.Add(newCellSettings)
											End Select
											customCellSettings = Nothing
										Next
								End Select
								'Zur Liste hinzufügen
								cellsettingsList.Add(reportElementTableDataCellSettings)
								'Alte Eigenschaften und Listen entfernen
								.RemoveProperty("StylingMode")
								' The old properties are removed only after the new entries were
								' built from them, because the mapping above reads them.
								.RemoveProperty("CustomStyleApplicationSettings")
								.RemoveChildEntityList("CustomStyleApplicationSettingsByCellType")
							End If
						End With
					Next
					'Update Report
					pNewEntityModel.Persist(report, pRepository)
				Next
			Next
		End Sub

		''' <summary>
		''' Removes HorizontalAxisMinValue from the MsoChartSettings inside the ExportSettings of
		''' collected elements in Excel, PowerPoint and Word reports, then persists each report that
		''' gets past the empty check.
		''' </summary>
		Private Shared Sub UpgradeMsoChartSettings(pRepository As AbstractRepository, pNewEntityModel As UpgraderEntityModel)
			Dim allComponents As AbstractComponentEntityList = New AbstractComponentEntityList()

			For Each rootEntityTypeName In New String() {
					"MicrosoftExcelReport",
					"MicrosoftPowerPointReport",
					"MicrosoftWordReport"
					}
				For Each report As AbstractRootEntity In pRepository.QueryEntities(rootEntityTypeName)

					'Sammle alle Komponentent zusammen
					For Each element As AbstractEntity In report.GetChildEntityList("Elements").Entities
						' The collection step mirrors the table upgrade above: only elements of
						' type TableReportElement are gathered, from the report and from its
						' element groups.
						If element.EntityTypeName = "TableReportElement" Then
							allComponents.Add(element)
						End If
					Next
					For Each elementGroup As AbstractEntity In report.GetChildEntityList("ElementGroups").Entities
						For Each element As AbstractEntity In elementGroup.GetChildEntityList("Elements").Entities
							If element.EntityTypeName = "TableReportElement" Then
								allComponents.Add(element)
							End If
						Next
					Next
					If allComponents.Count = 0 Then Continue For

					'Alle Chart Components Updaten
					For Each component As AbstractComponentEntity In allComponents
						With component
							'Eigenschaft HorizontalAxisMinValue bei allen Charts loeschen
							If .HasProperty("ExportSettings") Then
								' Each level (ExportSettings, then MsoChartSettings) is checked
								' before it is used. If either level is missing or
								' MsoChartSettings is Nothing, the component is left unchanged.
								If .GetPropertyValueAs(Of AbstractComponentEntity)("ExportSettings").HasProperty("MsoChartSettings") Then
									If .GetPropertyValueAs(Of AbstractComponentEntity)("ExportSettings").GetPropertyValueAs(Of AbstractComponentEntity)("MsoChartSettings") IsNot Nothing Then
										.GetPropertyValueAs(Of AbstractComponentEntity)("ExportSettings").GetPropertyValueAs(Of AbstractComponentEntity)("MsoChartSettings").RemoveProperty("HorizontalAxisMinValue")
									End If
								End If
							End If
						End With
					Next
					'Update Report
					pNewEntityModel.Persist(report, pRepository)
				Next
			Next
		End Sub

		''' <summary>
		''' Renumbers the ExclusionBehavior of elements in Excel reports to the new
		''' AttachmentExclusionBehavior values, then persists each report that gets past the empty
		''' check.
		''' </summary>
		Private Shared Sub UpgradeMicrosoftExcelExclusionBehaviorsSettings(pRepository As AbstractRepository, pNewEntityModel As UpgraderEntityModel)
			Dim allComponents As AbstractComponentEntityList = New AbstractComponentEntityList()
			Dim componentsWithExclusionSettings As AbstractComponentEntityList = New AbstractComponentEntityList()

			For Each report As AbstractRootEntity In pRepository.QueryEntities("MicrosoftExcelReport")

				'Sammle alle Komponentent zusammen
				For Each element As AbstractEntity In report.GetChildEntityList("Elements").Entities
					' All elements are collected here regardless of type; the filter below picks
					' the ones that carry exclusion settings.
					allComponents.Add(element)
				Next

				For Each elementGroup As AbstractEntity In report.GetChildEntityList("ElementGroups").Entities
					For Each element As AbstractEntity In elementGroup.GetChildEntityList("Elements").Entities
						allComponents.Add(element)
					Next
				Next

				For Each component As AbstractComponentEntity In allComponents
					' Only these five element types are considered to carry ExclusionSettings.
					If component.EntityTypeName = "ChartReportElement" OrElse
							component.EntityTypeName = "ExpressionReportElement" OrElse
							component.EntityTypeName = "TableReportElement" OrElse
							component.EntityTypeName = "ImageReportElement" OrElse
							component.EntityTypeName = "HyperlinkReportElement" Then
						componentsWithExclusionSettings.Add(component)
					End If
				Next
				If componentsWithExclusionSettings.Count = 0 Then Continue For

				For Each componentWithExclusionSetting As AbstractComponentEntity In componentsWithExclusionSettings
					' Elements without the property, or with a Nothing value, are skipped.
					If componentWithExclusionSetting.HasProperty("ExclusionSettings") AndAlso componentWithExclusionSetting.GetPropertyValue("ExclusionSettings") IsNot Nothing Then
						Dim tmpExclusionSettingsComponent As AbstractComponentEntity = componentWithExclusionSetting.GetPropertyValueAs(Of AbstractComponentEntity)("ExclusionSettings")
						' Stored value 1 becomes AllCellsToAttachments and 3 becomes
						' CellsBetweenExclusionsToAttachments; any other value, for example 0 or
						' 2, stays as stored.
						If tmpExclusionSettingsComponent.GetPropertyValueAs(Of Byte)("ExclusionBehavior") = 1 Then
							tmpExclusionSettingsComponent.SetPropertyValue("ExclusionBehavior", AttachmentExclusionBehavior.AllCellsToAttachments)
						ElseIf tmpExclusionSettingsComponent.GetPropertyValueAs(Of Byte)("ExclusionBehavior") = 3 Then
							tmpExclusionSettingsComponent.SetPropertyValue("ExclusionBehavior", AttachmentExclusionBehavior.CellsBetweenExclusionsToAttachments)
						Else
							tmpExclusionSettingsComponent = Nothing
						End If
					End If
				Next
				' The whole report is written back through the new model, including the nested
				' exclusion settings changed above.
				pNewEntityModel.Persist(report, pRepository)
			Next
		End Sub

#End Region

	End Class
End Namespace
