/*
 * Serializable data contract with start and stop flags for the item named by Id; only its three
 * DataMember properties are serialized.
 */
using System.Runtime.Serialization;

namespace FenleTia.Models
{
    [DataContract]
    public class JobPermissionsModel
    {
        /// <summary>
        /// ScheduleId, RelationId or JobId
        /// </summary>
        [DataMember]
        public string Id { get; set; }

        [DataMember]
        public bool CanStart { get; set; }

        [DataMember]
        public bool CanStop { get; set; }
    }
}
