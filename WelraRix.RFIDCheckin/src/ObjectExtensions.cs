using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace WelraRix.Base.Extensions
{
    public static class ObjectExtensions
    {
        /// <summary>
        /// Returns a copy that shares nothing with the original, made by serializing a
        /// [Serializable] object. A null object gives null.
        /// </summary>
        public static T _DeepCopy<T>(this T source) where T : class
        {
            if (source == null) return null;
            var formatter = new BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, source);
                stream.Position = 0;
                return (T)formatter.Deserialize(stream);
            }
        }
    }
}
