using System;
using Sp.Agent;

namespace ZenneNia.NetworkLicense.SoftwarePotentialTools
{
    public static class Hellper
    {
        /// <summary>The licence distributor the agent is configured with (null when none is).</summary>
        public static Uri GetDistributorURI()
        {
            return SpAgent.Configuration.DistributorBaseUri;
        }
    }
}
