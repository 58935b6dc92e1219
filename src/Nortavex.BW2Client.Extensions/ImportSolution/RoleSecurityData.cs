/*
 * Holds one role's permissions within one security group, both identified by GUID strings.
 */
namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    public class RoleSecurityData
    {
        public string RoleGuid { get; set; }
        public string SecurityGroupGuid { get; set; } 
        /// <summary>
        /// Each of create, read, export, edit and delete has an allow flag paired with the
        /// condition string declared right after it.
        /// </summary>
        public bool AllowCreate { get; set; } 
        public string AllowCreateCondition { get; set; }
        public bool AllowRead { get; set; }  
        public string AllowReadCondition { get; set; }
        public bool AllowExport { get; set; } 
        public string AllowExportCondition { get; set; }
        public bool AllowEdit { get; set; }
        public string AllowEditCondition { get; set; }
        public bool AllowDelete { get; set; } 
        public string AllowDeleteCondition { get; set; }
    }
}
