using System;

namespace ZenneNia.NetworkLicense.Classes
{
    public class NetworkLicenseExpirationManager
    {
        /// <summary>
        /// Devuelve Si la licencia ha caducado o ha sido manipulada la hora del fichero.
        /// </summary>
        /// <param name="dt">Fecha y hora del archivo</param>
        /// <param name="lrt">Last run time</param>
        /// <param name="dvu">Date valid until</param>
        /// <returns></returns>
        public static bool IsExpired(DateTime dt, DateTime lrt,DateTime dvu)
        {
            try
            {
                var now = DateTime.Now;

                if (dvu < now)
                    return true;

                //Hours between Now and the Last Run Time
                TimeSpan t = lrt - now;
                if (t.TotalHours > 24)
                    return true;
                
                //Hours between the license file and the Last Run Time
                if ((dt - lrt).TotalHours > 24)
                    return true;

                if (dt > now)
                    return true;
            }
            catch (Exception)
            {
                return false;
            }

            return false;
        }

        public static bool IsMaxLicenseCheckoutTimePassed(DateTime dt, TimeSpan mts)
        {
            var now = DateTime.Now;
            if (now - dt > mts)
                return true;
            return false;
        }
    }
}
