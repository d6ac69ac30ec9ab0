/*
 * Writes a double into a named parameter of a FamilyInstance, passing the value through MyUnit
 * conversions and wrapping the write in GlobalTransaction start and commit calls. Exceptions from
 * looking up or setting the parameter are caught and logged through DebugUtils, not rethrown.
 */
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using ZenneNia.UnitUtilities;


namespace ZenneNia.Extentions.InsertElements
{
    public class ParameterSetter
    {

        public static void WriteDoubleParameterToFamilyInstance(FamilyInstance _fi, string parameterName, DisplayUnitType dut, double parameterValue, bool useTransaction = true)
        {
            // Pass false only when the caller already manages a GlobalTransaction; the start here
            // and the commit below must stay paired.
            if (useTransaction)
                GlobalTransaction.StartTransaction();
            // A null instance skips the write, but the transaction is still started and committed.
            if (_fi != null)
            {
                try
                {
                    Parameter parameter = _fi.GetParameter(parameterName);
                    if (parameter != null)
                    {
                        // The value goes through CovertToAPI with dut, then CovertFromAPI with the
                        // parameter's own display unit, then CovertToAPI with that unit again
                        // before Set.
                        double internalValue = MyUnit.CovertToAPI(parameterValue, dut);
                        double alienValue = MyUnit.CovertFromAPI(parameter.DisplayUnitType, internalValue);
                        parameter.Set(MyUnit.CovertToAPI(alienValue, parameter.DisplayUnitType));

                    }
                }
                catch (System.Exception e)
                {
                    DebugUtils.WriteLine(e);
                }
            }
            if (useTransaction)
                GlobalTransaction.CommitTransaction();
        }

        public static void WriteDoubleParameterToFamilyInstanceAsIs(FamilyInstance _fi, string parameterName, DisplayUnitType dut, double parameterValue)
        {
            GlobalTransaction.StartTransaction();
            if (_fi != null)
            {
                try
                {
                    Parameter parameter = _fi.GetParameter(parameterName);
                    if (parameter != null)
                    {
                        // The value is handed to CovertToAPI with the parameter's own display
                        // unit, so dut plays no part here; the transaction is always used.
                        parameter.Set(MyUnit.CovertToAPI(parameterValue, parameter.DisplayUnitType));

                    }
                }
                catch (System.Exception e)
                {
                    DebugUtils.WriteLine(e);
                }
            }
            GlobalTransaction.CommitTransaction();
        }
    }
}
