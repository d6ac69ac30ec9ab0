/*
 * Maps a virtual grid family type to Supply, Return or Sprinkler by reading its text type
 * parameters. The checks run in a fixed order: the Supply classification, then the Return
 * classification, then the sprinkler subcomponent, and the first match wins. Any exception thrown
 * by a lookup is swallowed, so the next check still runs.
 */
using System;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    public static class VirtualGridTypeUtilities
    {
        public static VirtualGridType GetGridType(FamilySymbol gridFs)
        {
            if (gridFs != null)
            {
                try
                {
                    string category = gridFs.GetParameter(GlobalParametersVG
                                                         .VirtualGridClassificationTypeParameter).AsString();
                    if (category == GlobalParametersVG.VirtualGridSubComponentParameterValueSupply)
                        return VirtualGridType.Supply;
                }
                catch (Exception)
                {                    
                }

                try
                {
                    string category = gridFs.GetParameter(GlobalParametersVG
                                                        .VirtualGridClassificationTypeParameter).AsString();
                    if (category == GlobalParametersVG.VirtualGridSubComponentParameterValueReturn)
                        return VirtualGridType.Return;
                }
                catch (Exception)
                {                    
                }

                // The sprinkler check reads a different parameter from the one used by the first
                // two checks.
                try
                {
                    string category = gridFs.GetParameter(GlobalParametersVG
                                                        .VirtualGridSubComponentParameter).AsString();
                    if (category == GlobalParametersVG.VirtualGridSubComponentParameterValueSprinkler)
                        return VirtualGridType.Sprinkler;
                }
                catch (Exception)
                {
                }
            }            

            // A null type, or one matching none of the three values, is reported as Return.
            return VirtualGridType.Return;            
        }   
    }
}
