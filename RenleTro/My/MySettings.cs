/*
 * Exposes one shared settings instance, wrapped once by Synchronized when the class loads, through
 * the static Default property.
 */
namespace RenleTro.My {
    internal sealed partial class MySettings {
        private static MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default {
            get {
                return defaultInstance;
            }
        }
    }
}
