/*
 * Thin generic wrappers over Json.NET that turn an object into JSON text and JSON text back into
 * an object of the requested type.
 */
using Newtonsoft.Json;

namespace AppFarmaDig.BLL
{
    public class JsonSerialize
    {
        public string ConverteObjectParaJSon<T>(T obj)
        {
            return JsonConvert.SerializeObject(obj);
        }

        public T ConverteJSonParaObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }
}
