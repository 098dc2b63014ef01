/*
 * Lowercases every property name this resolver serializes, so TimeOut becomes timeout.
 */
using Newtonsoft.Json.Serialization;



public class LowercaseContractResolver : DefaultContractResolver
{
    protected override string ResolvePropertyName(string propertyName)
    {
        return propertyName.ToLower();
    }

}
