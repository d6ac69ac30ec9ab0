// Stand-in for Sp.Agent, a third-party licensing agent that can't be had here.
// Only the members the code calls. It holds the agent's configuration; it grants no licence.
using System;

namespace Sp.Agent
{
    public static class SpAgent
    {
        public static AgentConfiguration Configuration { get; } = new AgentConfiguration();
    }

    public class AgentConfiguration
    {
        /// <summary>The licence distributor's address (a network licence service).</summary>
        public Uri DistributorBaseUri { get; set; }
    }
}
