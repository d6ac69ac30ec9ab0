namespace ZenneNia.Extentions.Common.Controls.DataReader
{
    /// <summary>
    /// Информация о параметре необходимая для записи общего параметра из файла
    /// </summary>
    public class DataReaderParameterInfo
    {
        /// <summary>
        /// Fields are typed object, so any value is accepted; callers must cast back to the type
        /// they stored, or the cast fails at run time.
        /// </summary>
        public DataReaderParameterInfo(object parameterType, object unitType, object displayUnitType)
        {
            this.parameterType = parameterType;
            this.unitType = unitType;
            this.displayUnitType = displayUnitType;
        }

        /// <summary>
        /// Leaves all three fields null until they are set.
        /// </summary>
        public DataReaderParameterInfo()
        {
        }

        public object parameterType;
        public object unitType;
        public object displayUnitType;
    }
}
