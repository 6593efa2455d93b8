using GeoFramework;

namespace SeldeTor {
    /// <summary>
    /// Struct for setting up a new map provider for ObvovioConfiguration
    /// </summary>
    public struct MapProviderDescriptor {
        /// <summary>
        /// The URL for the service that can give us more metadata about the map provider
        /// </summary>
        public string mapMetadataUrl;

        /// <summary>
        /// The service for the map provider
        /// </summary>
        public string mapServiceUrl;

        /// <summary>
        /// The size of the tile in pixels
        /// </summary>
        public int tileSizePixels;

        /// <summary>
        /// The size of the tile in world coordinates
        /// </summary>
        public Distance tileSizeWorld;
    }
}
