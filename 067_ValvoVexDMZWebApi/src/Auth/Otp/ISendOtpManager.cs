/*
 * Sends a one-time code for a request and returns a response model.
 */
using ValvoVex.DMZ.WebApi.Models.Auth;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Auth.Otp
{
    public interface ISendOtpManager
    {
        SendOtpResponseModel Send(SendOtpDto sendOtpDto, HttpContextBase context);
    }
}
