/*
 * Structured error reply shape: a code and description plus nested content holding a list of
 * errors, each with an ID, a message and validation messages.
 */
using System.Collections.Generic;

namespace SOLMELIN.OIC.Responses
{
    public class Content
    {
        public string code { get; set; }
        public string description { get; set; }
        public Content2 content { get; set; }

        #region Classes

        public class Content2
        {
            public string pxObjClass { get; set; }
            public List<Error> errors { get; set; }
        }

        public class Error
        {
            public string ID { get; set; }
            public string message { get; set; }
            public string pxObjClass { get; set; }
            public List<validationMessage> ValidationMessages { get; set; }
        }

        /// <summary>
        /// Each validation entry pairs the Path it refers to with its ValidationMessage text.
        /// </summary>
        public class validationMessage
        {
            public string Path { get; set; }
            public string pxObjClass { get; set; }
            public string ValidationMessage { get; set; }
        }
        #endregion
    }
}
