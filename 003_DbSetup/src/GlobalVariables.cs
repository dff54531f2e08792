/*
 * Holds one record of sixteen nullable float slots, Global1 to Global16, keyed by RecordID. Every
 * slot is an auto-property, so an unset slot reads null rather than 0.
 */
namespace DbSetup
{
    public class GlobalVariables
    {
        public decimal RecordID { get; set; }

        public float? Global1 { get; set; }

        public float? Global2 { get; set; }

        public float? Global3 { get; set; }

        public float? Global4 { get; set; }

        public float? Global5 { get; set; }

        public float? Global6 { get; set; }

        public float? Global7 { get; set; }

        public float? Global8 { get; set; }

        public float? Global9 { get; set; }

        public float? Global10 { get; set; }

        public float? Global11 { get; set; }

        public float? Global12 { get; set; }

        public float? Global13 { get; set; }

        public float? Global14 { get; set; }

        public float? Global15 { get; set; }

        /// <summary>
        /// Global16 is the last slot. Adding more means adding a property, as there is no indexed
        /// access.
        /// </summary>
        public float? Global16 { get; set; }
    }
}
