/*
 * Holds one integer field and a list of integer ids, both set up by the parameterless constructor.
 */
using System.Collections.Generic;

namespace ZenneNia.Extentions.MEP.CompleteSystemElementsWalker
{
    public class PipeFixtureInformation
    {
        #region Поля

        public int SK;

        public List<int> FixturIdList;
        #endregion

        #region Конструкторы

        public PipeFixtureInformation()
        {
            SK = 0;
            // The list starts empty rather than null, so callers can add ids without a null check.
            FixturIdList = new List<int>();
        }

        #endregion
    }
}
