/*
 * Plain data holder pairing a context name with string-keyed string parameters.
 */
using System.Collections.Generic;
using System.Web;

namespace TeX.Models
{
    public class Contexts
    {
        public string name { get; set; }
        public Dictionary<string, string> parameters { get; set; }
    }    
}
