/*
 * Derives, copies, moves, opens and saves the formula files that go with parameters files, and
 * keeps the formulas loaded for the current parameters file. Each formula file name is the
 * parameters file name with FilePrefix in front, so a parameters file "C:\cfg\walls.xml" pairs
 * with "C:\cfg\f_walls.xml". The copy and move methods work only on these paired files. Opening
 * and saving resolve the prefixed name through ApplicationData and read or write the shared
 * AvailableFormulasForParameters container. Open should run before lookups, so that they see that
 * file's formulas rather than an empty container.
 */
using System.IO;
using TelveTor.ElementExtentions;
using TelveTor.Utilities;
using ZenneNia.Extentions.CalculateValue;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
  public class FormulasController
  {
    private FormulasContainer _availableFormulasForParameters;
    /// <summary>
    /// Never returns null: a null field, whether never set, assigned null or left by loading, is
    /// replaced by a new empty container on the next read.
    /// </summary>
    public FormulasContainer AvailableFormulasForParameters
    {
      get
      {
        if (_availableFormulasForParameters == null)
        {
          _availableFormulasForParameters = new FormulasContainer();
        }
        return _availableFormulasForParameters;
      }
      set { _availableFormulasForParameters = value; }
    }

    /// <summary>
    /// Changing this prefix changes which formula files every method here finds, copies, moves,
    /// opens and saves.
    /// </summary>
    public string FilePrefix = "f_";

    public FormulasController()
    {
    }

    internal void CopyFormulasFilesBySelectedParametersFile(string sspFFN, string dspFFN)
    {
      #region init
      string sspFileName = FilePrefix + Path.GetFileName(sspFFN);
      string dspFileName = FilePrefix + Path.GetFileName(dspFFN);

      string srcFullFileName = Path.Combine(Path.GetDirectoryName(sspFFN), sspFileName);
      // Copies only when the source formula file exists; otherwise the call does nothing. The
      // destination is resolved through ApplicationData with the Delete action.
      if (!string.IsNullOrEmpty(srcFullFileName) && File.Exists(srcFullFileName))
      {
        string destFullFileName = ApplicationData.GetFileName(dspFileName, ApplicationData.FileExistsAction.Delete);
        InputOutputUtilities.CopyFile(srcFullFileName, destFullFileName);
      }
      #endregion init
    }

    internal void CopyFormulasToApropriateConfigurationBySelectedParametersFile(string sspFFN, string dspFFN)
    {
      #region init
      string sspFileName = FilePrefix + Path.GetFileName(sspFFN);
      string dspFileName = FilePrefix + Path.GetFileName(dspFFN);

      string srcFullFileName = Path.Combine(Path.GetDirectoryName(sspFFN), sspFileName);
      string destFullFileName = Path.Combine(Path.GetDirectoryName(dspFFN), dspFileName);

      // An existing destination is removed before copying. The copy itself runs even when no
      // source formula file exists.
      if (!string.IsNullOrEmpty(destFullFileName) && File.Exists(destFullFileName))
      {
        InputOutputUtilities.DeleteFile(destFullFileName);
      }
      InputOutputUtilities.CopyFile(srcFullFileName, destFullFileName);
      #endregion init
    }

    internal void MoveFileBySelectedParametersFile(string sspFFN, string dspFFN)
    {
      #region init
      string sspFileName = FilePrefix + Path.GetFileName(sspFFN);
      string dspFileName = FilePrefix + Path.GetFileName(dspFFN);

      string srcFullFileName = Path.Combine(Path.GetDirectoryName(sspFFN), sspFileName);
      string destFullFileName = Path.Combine(Path.GetDirectoryName(dspFFN), dspFileName);

      InputOutputUtilities.MoveFile(srcFullFileName, destFullFileName);
      #endregion init
    }

    internal void OpenFormulasByCurrentSelectedParametersFile(string specifiedParametersFileName)
    {
      #region init
      // The prefix goes before the name as passed, with no directory stripped, so callers pass a
      // bare file name here.
      string str = FilePrefix + specifiedParametersFileName;

      string fullFileName = ApplicationData.GetFileName(str, ApplicationData.FileExistsAction.None);

      // Writes the field directly, so whatever OpenFormulas returns replaces the current formulas.
      // A null result becomes an empty container on the next property read.
      _availableFormulasForParameters = FormulasContainer.OpenFormulas(fullFileName);
      #endregion init
    }

    internal void SaveFormulas(string specifiedParametersFileName)
    {
      #region init
      string str = FilePrefix + specifiedParametersFileName;

      string fullFileName = ApplicationData.GetFileName(str, ApplicationData.FileExistsAction.None);

      // Reads through the property, so an empty container is written rather than null.
      ApplicationData.SerializeXmlWithPath(AvailableFormulasForParameters, fullFileName);
      #endregion init
    }

    internal ParameterFormulas GetFormulasForParameter(ParameterInfo parameter)
    {
      ParameterFormulas fe = null;
      #region init
      // Any exception from the lookup is swallowed and reported as null, the same result as
      // finding no formulas.
      try
      {
        fe = AvailableFormulasForParameters.GetFormulasForParameter(parameter);
      }
      catch
      {
        fe = null;
      }
      #endregion init
      return fe;
    }

    internal void AddUpdateFormulas(ParameterFormulas parameterFormulas)
    {
      AvailableFormulasForParameters.AddUpdateFormula(parameterFormulas);
    }
  }
}
