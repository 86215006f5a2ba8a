/*
 * Defines the data shapes for contact records read from JSON with Newtonsoft.Json. `CHQRecord`
 * holds a record's id, type, parent id and name, plus arrays of the smaller telephone, web, email
 * and postal address types. Each `JsonProperty` attribute ties a property to its camelCase JSON
 * key. The attribute also lets the serializer populate these internal properties, which it would
 * otherwise skip.
 */
using Newtonsoft.Json;

namespace addinMeldeRo
{
    internal class CHQRecord
    {
        [JsonProperty("id")] internal int id { get; set; }
        [JsonProperty("type")] internal int type { get; set; }
        /// <summary>
        /// An integer property, so a JSON record with no "parentId" key deserializes to 0.
        /// </summary>
        [JsonProperty("parentId")] internal int parentId { get; set; }
        [JsonProperty("name")] internal string name { get; set; }
        [JsonProperty("telephones")] internal CHQTelephone[] telephones { get; set; }
        [JsonProperty("webAddresses")] internal CHQWebAddress[] webAddresses { get; set; }
        [JsonProperty("emailAddresses")] internal CHQEmailAddress[] emailAddresses { get; set; }
        [JsonProperty("addresses")] internal CHQAddress[] addresses { get; set; }
    }

    internal class CHQTelephone
    {
        [JsonProperty("type")] internal string type { get; set; }
        [JsonProperty("number")] internal string number { get; set; }
    }

    internal class CHQWebAddress
    {
        [JsonProperty("url")] internal string url { get; set; }
    }

    internal class CHQEmailAddress
    {
        [JsonProperty("type")] internal string type { get; set; }
        [JsonProperty("address")] internal string address { get; set; }
    }

    internal class CHQAddress
    {
        [JsonProperty("type")] internal string type { get; set; }
        /// <summary>
        /// Holds the address text in one string, stored apart from the postcode and country.
        /// </summary>
        [JsonProperty("address")] internal string address { get; set; }
        [JsonProperty("postcode")] internal string postcode { get; set; }
        [JsonProperty("country")] internal string country { get; set; }
    }

}
