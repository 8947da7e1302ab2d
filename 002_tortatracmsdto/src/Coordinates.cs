/*
 * Holds a latitude, a longitude and a grid square, and a new object starts in the cleared state.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class Coordinates
        {
        /// <summary>
        /// Without an Order, DataContractSerializer writes these members alphabetically:
        /// Gridsquare, then Latitude, then Longitude.
        /// </summary>
        [DataMember]
        public double Latitude { get; set; }
        [DataMember]
        public double Longitude { get; set; }
        [DataMember]
        public string Gridsquare { get; set; }

        public Coordinates()
            {
            Clear();
            }

        /// <summary>
        /// Clear sets 0,0 and an empty grid square. Because 0,0 is also a real position, a cleared
        /// value cannot be told apart from it by the numbers alone.
        /// </summary>
        public void Clear()
            {
            Latitude = 0;
            Longitude = 0;
            Gridsquare = string.Empty;
            }
        }
    }
