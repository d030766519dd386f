using System.Collections.Generic;

namespace BancoDados
{
    /// <summary>
    /// Type of class that represents the list of targets that can be stored via a serialize/deserialize strategy
    /// </summary>
    [System.Serializable]
    public class TargetList
    {
        /// <summary>
        /// Starts empty so a new or deserialised instance has a list before any targets are added.
        /// </summary>
        private List<string> _targets = new List<string>();
        public List<string> Targets
        {
            get { return _targets; }
            set { _targets = value; }
        }
    }
}
