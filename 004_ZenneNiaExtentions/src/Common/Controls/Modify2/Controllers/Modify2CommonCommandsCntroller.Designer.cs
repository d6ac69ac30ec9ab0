using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Utilities;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public partial class Modify2CommonCommandsCntroller : ElementInfoControlerModify2, IModifyElementsController2
    {
        #region Приватное Метод

        private bool Check4ChangeTypeParametersVisible(List<Element> selectedElements, string parameterNames)
        {
            foreach (Element m_element in selectedElements)
            {
                Element m_Type = m_element.GetObjectTypeAsElement();
                if (m_Type != null)
                {
                    Parameter paramType = m_Type.GetParameter(parameterNames);
                    if (paramType != null)
                    {
                        if (paramType.StorageType == StorageType.ElementId) { return false; }
                    }
                    else return false;
                }
                else return false;
            }
            return true;
        }

        private bool Check4Material(Element oElement)
        {
            try
            {
                if (oElement != null)
                {
                    bool isInstanceParameter;
                    Parameter paramColumn = oElement.GetParameter_InstanceOrType(_elementBrowser.GetSelectedColumns()[0].Name, out isInstanceParameter);
                    if (paramColumn != null)
                    {
                        if (paramColumn.IsReadOnly == false && paramColumn.StorageType == StorageType.ElementId && paramColumn.Definition.ParameterType == ParameterType.Material) { return true; }
                    }
                }
            }
            catch (Exception) { }
            return false;
        }

        private string ChangeMaterial(Element element, DataGridViewColumn dataGridViewColumn, List<Element> elementsToChange)
        {
            string result = string.Empty;
            bool isInstanceParameter;
            Parameter paramColumn = element.GetParameter_InstanceOrType(dataGridViewColumn.Name, out isInstanceParameter);
            if (paramColumn != null && paramColumn.IsReadOnly == false && paramColumn.StorageType == StorageType.ElementId)
            {
                Element el = element.Document.GetElement(paramColumn.AsElementId());
                if ((el != null && el.Category != null && el.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Materials) || (paramColumn.Definition.ParameterType == ParameterType.Material && element.GetParameter(paramColumn.Definition) != null))
                {
                    DataTable masterTable = PrepareDataTAbleForChangeMaterial(element, el);
                    DataView dv = masterTable.DefaultView;

                    FormShowData f = new FormShowData(dv, "Change Material", DataGridViewSelectionMode.FullRowSelect, new bool[] { true, false }, new int[] { 300 }, new string[] { "Material", "" });
                    f.Width = 300;
                    f.EnableDoubleClick();
                    f.dataGrid.MultiSelect = false;
                    if (f.ShowDialog() == DialogResult.OK)
                    {
                        DataGridViewSelectedRowCollection dgr = f.dataGrid.SelectedRows;
                        ElementId newMaterialEl = null;
                        foreach (DataGridViewRow dgrow in dgr)
                        {
                            newMaterialEl = (ElementId)dgrow.Cells["CategoryId"].Value;
                            break;
                        }
                        if (newMaterialEl != null)
                        {
                            Element newMaterial = element.Document.GetElement(newMaterialEl);
                            if (newMaterial != null)
                            {
                                foreach (Element el1 in elementsToChange)
                                {
                                    try
                                    {
                                        isInstanceParameter = false;
                                        paramColumn = el1.GetParameter_InstanceOrType(dataGridViewColumn.Name, out isInstanceParameter);
                                        if (paramColumn != null) { paramColumn.Set(newMaterialEl); }
                                    }
                                    catch { }
                                }
                                result = newMaterial.Name;
                            }
                        }
                    }

                }
            }
            return result;
        }

        private static DataTable PrepareDataTAbleForChangeMaterial(Element element, Element elMaterial)
        {
            FilteredElementCollector fec = new FilteredElementCollector(element.Document);
            List<Element> DataTableRows = new List<Element>();

            if (elMaterial != null && elMaterial.Category != null)
            {
                DataTableRows = fec.OfCategoryId(elMaterial.Category.Id).WhereElementIsNotElementType().ToElements() as List<Element>;
            }
            else
            {
                DataTableRows = fec.OfCategory(BuiltInCategory.OST_Materials).WhereElementIsNotElementType().ToElements() as List<Element>;
            }

            DataTable masterTable = new DataTable();
            masterTable.Columns.Add("CategoryName", typeof(string));
            masterTable.Columns.Add("CategoryId", typeof(ElementId));
            foreach (Element x in DataTableRows)
            {
                masterTable.Rows.Add(new object[] { x.Name, x.Id });
            }

            masterTable.DefaultView.Sort = "CategoryName";
            return masterTable;
        }



        /// <summary>
        ///  ДЛЯ ПРОВЕРКИ ПЕРЕД ИЗМЕНЕНИЕМ (ПОКАЗОМ) ПУНКТЫ МЕНЮ
        /// </summary>
        public bool CheckIfChangeTypeIsAvailable(List<Element> selectedElements, out Family fam)
        {
            fam = null;
            foreach (Element m_element in selectedElements)
            {
                if (m_element is FamilyInstance)
                {
                    FamilyInstance fi = m_element as FamilyInstance;
                    if (fi.CanHaveTypeAssigned() == false)
                    {
                        return false;
                    }
                    else
                    {
                        if (fam == null) { fam = fi.Symbol.Family; }
                        else if (fam.Id != ((FamilyInstance)m_element).Symbol.Family.Id) { return false; }
                    }
                }
                else return false;
            }
            return true;
        }
        public bool CheckIfChangeTypeIsAvailable(List<Element> selectedElements)
        {
            foreach (Element m_element in selectedElements)
            {
                if (m_element is FamilyInstance)
                {
                    FamilyInstance fi = m_element as FamilyInstance;
                    if (fi.CanHaveTypeAssigned() == false)
                    {
                        return false;
                    }
                }
                else return false;
            }
            return true;
        }

        private void ChangeFamilyTypeEPP()
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            Family fam;
            if (!CheckIfChangeTypeIsAvailable(selectedElements, out fam)) { return; }

            DataTable masterTable = new DataTable();

            masterTable.Columns.Add("FamilySymbolName", typeof(string));
            masterTable.Columns.Add("FamilySymbolId", typeof(ElementId));

            foreach (FamilySymbol fi in fam.Symbols)
            {
                masterTable.Rows.Add(new object[] { fi.Name, fi.Id });
            }

            masterTable.DefaultView.Sort = "FamilySymbolName";

            DataView dv = masterTable.DefaultView;

            FormShowData f = new FormShowData(dv, "Change Family Type", DataGridViewSelectionMode.FullRowSelect, new bool[] { true, false }, new int[] { 300 }, new string[] { "Family Type", "" });
            f.EnableDoubleClick();
            f.dataGrid.MultiSelect = false;
            if (f.ShowDialog() == DialogResult.OK)
            {
                DataGridViewSelectedRowCollection dgr = f.dataGrid.SelectedRows;
                ElementId newFamilyTypeEl = null;
                foreach (DataGridViewRow dgrow in dgr)
                {
                    newFamilyTypeEl = (ElementId)dgrow.Cells["FamilySymbolId"].Value;
                    break;
                }
                bool hasChanged = false;
                if (newFamilyTypeEl != null)
                {
                    Transaction transaction = null;
                    System.Windows.Forms.Form pForm = _elementBrowser.FindForm();
                    if (!pForm.Modal) { transaction = TransactionUtilities.Start(_document, pForm.Text); }
                    try
                    {
                        foreach (Element m_element in selectedElements)
                        {
                            FamilyInstance fi = m_element as FamilyInstance;
                            if (fi != null && fi.Symbol.Id != newFamilyTypeEl)
                            {
                                m_element.ChangeTypeId(newFamilyTypeEl);
                                hasChanged = true;
                            }
                        }
                        if (transaction != null) { TransactionUtilities.Commit(transaction); }
                    }
                    catch
                    {
                        if (transaction != null) { TransactionUtilities.RollBack(transaction); }
                    }
                }
                if (hasChanged) { _elementBrowser.RefreshDataHEAVY(false, false); }
            }
        }

        private void menuItemReplaceType_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemReplaceType_ClickTask(sender, e); });
        }
        private void menuItemReplaceType_ClickTask(object sender, EventArgs e)
        {
            ReplaceFamilyType();
        }

        private void menuItemChangeType_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemChangeType_ClickTask(sender, e); });
        }
        private void menuItemChangeType_ClickTask(object sender, EventArgs e)
        {
            ChangeFamilyTypeEPP();
        }

        private List<ParameterInformation> SaveParameters(FamilyInstance fi, List<string> neededParameters)
        {
            List<ParameterInformation> parameters = new List<ParameterInformation>();
            Parameter paramSource = null;
            ParameterInformation paramInfoCopied = null;
            foreach (string param in neededParameters)
            {
                paramSource = ((Element)fi).GetParameter(param);
                if (ParameterInformation.IsValidParameterForCopying(paramSource))
                {
                    paramInfoCopied = new ParameterInformation(paramSource);
                    parameters.Add(paramInfoCopied);
                }
            }
            return parameters;
        }

        public void RestoreParameters(FamilyInstance fi, List<ParameterInformation> parameters)
        {
            foreach (ParameterInformation param in parameters)
            {
                try { param.RestoreParameterByName((Element)fi); } catch (Exception) { }
            }
        }

        private void ReplaceFamilyType()
        {
            Transaction transaction = null;
            try
            {
                System.Windows.Forms.Form pForm;
                try
                {
                    pForm = _elementBrowser.FindForm();
                    if (!pForm.Modal) { transaction = TransactionUtilities.Start(_document, pForm.Text); }
                }
                catch { }

                List<Element> selectedElements = _elementBrowser.GetSelectedElements();
                List<string> columnNames = _elementBrowser.GetSelectedColumnsNames();
                if (selectedElements.Count == 0) { return; }
                if (CheckIfChangeTypeIsAvailable(selectedElements) == false) { return; }

                CategoryBrowserForm dns = new CategoryBrowserForm();
                dns.ShowKeepOldDimensionsCheckBox(false);
                dns.buttonEditFamilySetVisible(false);
                dns.buttonCloseVisible(true);
                dns.buttonOkVisible(true);
                dns.InitializeForTypeChange(_uiApp, selectedElements[0].Category.Id, selectedElements);
                dns.Text = Tallenex.Mui.Localization.GetString("menuItemReplaceElement");
                if (dns.ShowDialog() == DialogResult.OK && dns.SelectedElementId != null)
                {
                    List<ParameterInformation> parameters=null;
                    bool hasChanged = false;
                    foreach (Element m_element in selectedElements)
                    {
                        if (!Tallenex.Gui.Forms.Progress.IsShown) { Tallenex.Gui.Forms.Progress.Show(Tallenex.Mui.Localization.GetString("globalCaptionProceedingData"), true); }
                        if (m_element.IsValidType(dns.SelectedElementId) && ((FamilyInstance)m_element).Symbol.Id != dns.SelectedElementId)
                        {
                            parameters = SaveParameters((FamilyInstance)m_element, columnNames);
                            m_element.ChangeTypeId(dns.SelectedElementId);
                            RestoreParameters((FamilyInstance)m_element, parameters);
                            hasChanged = true;
                        }
                    }
                    if (Tallenex.Gui.Forms.Progress.IsShown) { Tallenex.Gui.Forms.Progress.Hide(); }
                    if (hasChanged)
                    {
                        if (transaction != null) { TransactionUtilities.Commit(transaction); }
                        _elementBrowser.RefreshDataLIGHT("", null, true, false, false);
                        if (Tallenex.Gui.Forms.Progress.IsShown) { Tallenex.Gui.Forms.Progress.Hide(); }
                    }
                    else { if (Tallenex.Gui.Forms.Progress.IsShown) { Tallenex.Gui.Forms.Progress.Hide(); } }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" ReplaceFamilyType()  ",ex);
            }
            finally
            {
                if (transaction != null) { if (TransactionUtilities.GetStatus(transaction) == TransactionStatus.Started) { TransactionUtilities.RollBack(transaction); } }
            }
        }







        public List<Wall> GetSelectwedWalls()
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();

            List<Wall> wallsSelected = new List<Wall>();
            foreach (Element m_element in selectedElements)
            {
                if (m_element is Wall)
                {
                    Wall wall = m_element as Wall;
                    if (wall != null) wallsSelected.Add(wall);
                }
            }
            return wallsSelected;
        }

        //ПРИСОЕДИНИТЬ СО ВСЕХ ОСТАЛЬНЫХ ТОРЦОВ
        public void menuItemAllowWallJoinsAtEnd_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemAllowWallJoinsAtEnd_ClickTask(sender, e); });
        }

        //ПРИСОЕДИНИТЬ СО ВСЕХ ОСТАЛЬНЫХ ТОРЦОВ
        public void menuItemAllowWallJoinsAtEnd_ClickTask(object sender, EventArgs e)
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            Transaction transaction = null;
            System.Windows.Forms.Form pForm = _elementBrowser.FindForm();
            if (!pForm.Modal) { transaction = TransactionUtilities.Start(_document, pForm.Text); }
            try
            {
                foreach (Element m_element in selectedElements)
                {
                    if (m_element is Wall)
                    {
                        WallUtils.AllowWallJoinAtEnd((m_element as Wall), 0);
                        WallUtils.AllowWallJoinAtEnd((m_element as Wall), 1);
                    }
                }
                if (transaction != null) { TransactionUtilities.Commit(transaction); }
            }
            catch
            {
                if (transaction != null) { TransactionUtilities.RollBack(transaction); }
            }
        }

        //ОТСОЕДИНИТЬ ОТ ВСЕХ ОСТАЛЬНЫХ ТОРЦОВ
        public void menuItemDisallowWallJoinsAtEnd_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemDisallowWallJoinsAtEnd_ClickTask(sender, e); });
        }
        //ОТСОЕДИНИТЬ ОТ ВСЕХ ОСТАЛЬНЫХ ТОРЦОВ
        public void menuItemDisallowWallJoinsAtEnd_ClickTask(object sender, EventArgs e)
        {
            List<Element> selectedElements = _elementBrowser.GetSelectedElements();
            Transaction transaction = null;
            System.Windows.Forms.Form pForm = _elementBrowser.FindForm();
            if (!pForm.Modal) { transaction = TransactionUtilities.Start(_document, pForm.Text); }
            try
            {
                foreach (Element m_element in selectedElements)
                {
                    if (m_element is Wall)
                    {
                        WallUtils.DisallowWallJoinAtEnd((m_element as Wall), 0);
                        WallUtils.DisallowWallJoinAtEnd((m_element as Wall), 1);
                    }
                }
                if (transaction != null) { TransactionUtilities.Commit(transaction); }
            }
            catch
            {
                if (transaction != null) { TransactionUtilities.RollBack(transaction); }
            }
        }

        private void menuItemWriteHandFlipOrientation_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemWriteHandFlipOrientation_ClickTask(sender, e); });
        }
        private void menuItemWriteHandFlipOrientation_ClickTask(object sender, EventArgs e)
        {
            try
            {
                string paramHostMark = null;
                List<Autodesk.Revit.DB.Element> elementsToFillSwingDirection = null;
                System.Windows.Forms.DataGridView dataGridView = _elementBrowser.bidBrowser.DataGridView;
                bool isParamTypeParPropPar1 = false;
                Autodesk.Revit.DB.Category category1 = null;
                if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isParamTypeParPropPar1, ref category1, ref paramHostMark,
                         ref elementsToFillSwingDirection, ref dataGridView, _uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.StorageType.String) == true)
                {
                    try
                    {
                        StartTransactionForModeless(Tallenex.Mui.Localization.GetString("menuItemWriteHandFlipOrientation"));
                        if (isParamTypeParPropPar1)
                        {
                            paramHostMark = ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.GetParameter(_uiApp.ActiveUIDocument.Document,
                                    category1, "", Autodesk.Revit.DB.ParameterType.Text, "", 0, 0, false, false);

                        }
                        if (string.IsNullOrWhiteSpace(paramHostMark)) { return; }
                        if (elementsToFillSwingDirection.Count == 1)
                        {
                            elementsToFillSwingDirection = _elementBrowser.GetAllElementsAsElementsForCategory(category1.Id.IntegerValue);
                        }
                        bool calculateOrientation = false;
                        if (ZenneNia.Extentions.Common.Controls.SwingDirection.SwingDirection.Write(_uiApp.ActiveUIDocument.Document, category1,
                            paramHostMark, ref elementsToFillSwingDirection, Tallenex.Mui.Localization.GetString("globalCaptionNotFlippedMirrored"),
                            Tallenex.Mui.Localization.GetString("globalCaptionFlippedMirrored"), true, this.menuItemWriteHandFlipOrientation.Text, true, calculateOrientation) == true)
                        {
                            _elementBrowser.AddToAllParametersIfNeeded(paramHostMark, elementsToFillSwingDirection);
                            _elementBrowser.AddToSelectedParameters(paramHostMark);
                            _elementBrowser.RefreshDataLIGHT(paramHostMark, null, true, true, false);
                        }
                    }
                    catch { }
                    finally
                    {
                        CommitModelessTransaction(false);
                    }
                }            }
            catch(Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        private void menuItemCalculateOrientation_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemCalculateOrientation_ClickTask(sender, e); });
        }
        private void menuItemCalculateOrientation_ClickTask(object sender, EventArgs e)
        {
            string paramHostMark = null;
            List<Autodesk.Revit.DB.Element> elementsToFillSwingDirection = null;
            System.Windows.Forms.DataGridView dataGridView = _elementBrowser.bidBrowser.DataGridView;
            bool isParamTypeParPropPar1 = false;
            Autodesk.Revit.DB.Category category1 = null;
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isParamTypeParPropPar1, ref category1, ref paramHostMark,
                     ref elementsToFillSwingDirection, ref dataGridView, _uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.StorageType.String) == true)
            {
                try
                {
                    StartTransactionForModeless(Tallenex.Mui.Localization.GetString("menuItemCalculateOrientation"));
                    if (isParamTypeParPropPar1)
                    {
                        paramHostMark = ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.GetParameter(_uiApp.ActiveUIDocument.Document,
                                category1, "", Autodesk.Revit.DB.ParameterType.Text, "", 0, 0, false, false);

                    }
                    if (string.IsNullOrWhiteSpace(paramHostMark)) { return; }
                    if (elementsToFillSwingDirection.Count == 1)
                    {
                        elementsToFillSwingDirection = _elementBrowser.GetAllElementsAsElementsForCategory(category1.Id.IntegerValue);
                    }
                    foreach (Element element in elementsToFillSwingDirection)
                    {
                        OrientationServices.SaveElementOrientation(element, paramHostMark);
                    }
                    _elementBrowser.AddToAllParametersIfNeeded(paramHostMark, elementsToFillSwingDirection);
                    _elementBrowser.AddToSelectedParameters(paramHostMark);
                    _elementBrowser.RefreshDataLIGHT(paramHostMark, null, true, true, false);
                }
                catch { }
                finally
                {
                    CommitModelessTransaction(false);
                }
            }
        }

        private void menuItemSetSwingDirection_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(delegate { menuItemSetSwingDirection_ClickTask(sender, e); });
        }
        private void menuItemSetSwingDirection_ClickTask(object sender, EventArgs e)
        {
            string paramHostMark = null;
            List<Autodesk.Revit.DB.Element> elementsToFillSwingDirection = null;
            System.Windows.Forms.DataGridView dataGridView = _elementBrowser.bidBrowser.DataGridView;
            bool isParamTypeParPropPar1 = false;
            Autodesk.Revit.DB.Category category1 = null;
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out isParamTypeParPropPar1, ref category1, ref paramHostMark,
                     ref elementsToFillSwingDirection, ref dataGridView, _uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.StorageType.String) == true)
            {
                try
                {
                    StartTransactionForModeless(Tallenex.Mui.Localization.GetString("menuItemSetSwingDirection"));
                    if (isParamTypeParPropPar1)
                    {
                        paramHostMark = ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.GetParameter(_uiApp.ActiveUIDocument.Document,
                                category1, "", Autodesk.Revit.DB.ParameterType.Text, "", 0, 0, false, false);

                    }
                    if (string.IsNullOrWhiteSpace(paramHostMark)) { return; }
                    if (elementsToFillSwingDirection.Count == 0 || elementsToFillSwingDirection.Count == 1) { elementsToFillSwingDirection = null; }
                    if (ZenneNia.Extentions.Common.Controls.SwingDirection.SwingDirection.Write(_uiApp.ActiveUIDocument.Document, category1,
                        paramHostMark, ref elementsToFillSwingDirection, null, null, false, null, false, false))
                    {
                        if (elementsToFillSwingDirection == null)
                        {
                            elementsToFillSwingDirection = _elementBrowser.GetAllElementsAsElements();
                        }
                        _elementBrowser.AddToAllParametersIfNeeded(paramHostMark, elementsToFillSwingDirection);
                        _elementBrowser.AddToSelectedParameters(paramHostMark);
                        _elementBrowser.RefreshDataLIGHT(paramHostMark, null, true, true, false);
                    }
                }
                catch { }
                finally
                {
                    CommitModelessTransaction(false);
                }
            }
        }









        #endregion
    }
}
