/*
 * Base error carried by results: a type, a numeric code and a description. ToString renders all
 * three, for example "ErrorType: InternalError, ErrorCode: 5, Description: x". The parameterless
 * constructor leaves the code at 0.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.Application.Contracts.Result.Errors
{
    public class Error
    {
        public Error()
        {
        }

        public Error(int errorCode, string description, ErrorType errorType)
            : this()
        {
            this.ErrorCode = errorCode;
            this.Description = description;
            this.ErrorType = errorType;
        }

        public ErrorType ErrorType { get; set; }

        public string Description { get; set; }

        public int ErrorCode { get; set; }

        public override string ToString()
        {
            return string.Format("ErrorType: {0}, ErrorCode: {1}, Description: {2}",
                this.ErrorType, this.ErrorCode, this.Description);
        }
    }
}
