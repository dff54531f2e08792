namespace DbSetup
{
    #region "EquipmentTable"
    /// <summary>
    /// One piece of equipment: a controller on an OPC server. OPCServerName is stored in the
    /// column OPCServer.
    /// </summary>
    public class Equipment
    {
        public decimal EquipmentID { get; set; }

        public string EquipmentName { get; set; }

        public string OPCServerName { get; set; }

        public string Description { get; set; }

        public decimal RecipeID { get; set; }
    }
    #endregion
}
