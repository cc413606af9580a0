using System;
using NorteVo;
using Xunit;

namespace CSharp.Tests.WebServices
{
    public class SMSUtilsTests
    {
        private readonly SMSUtils mSMS = new SMSUtils();
        private readonly string mId = WebStub.Digits(8);

        [Fact]
        public void ClockworkSendLowersTheBalance()
        {
            WebStub.Post("_admin/sms/accounts", "{\"provider\":\"clockwork\",\"key\":\"cw-" + mId + "\",\"balance\":1.00,\"price\":0.05}");
            Assert.Equal(1.00m, mSMS.CheckBalance("cw-" + mId, true));
            Assert.False(string.IsNullOrEmpty(mSMS.SendSMS("cw-" + mId, "447700900123", "Your MOT is due", "Garage")));
            Assert.Equal(0.95m, mSMS.CheckBalance("cw-" + mId, true));
            string lLong = mSMS.SendSMS("cw-" + mId, "447700900123", new string('x', 200), "Garage");
            Assert.Contains("\"id\":\"" + lLong + "\"", WebStub.Get("_admin/sms"));
            Assert.Equal(0.85m, mSMS.CheckBalance("cw-" + mId, true));
        }

        [Fact]
        public void DynMarkSendLowersTheCredit()
        {
            WebStub.Post("_admin/sms/accounts", "{\"provider\":\"dynmark\",\"user\":\"dm-" + mId + "\",\"password\":\"pw\",\"balance\":5}");
            Assert.Equal(5m, mSMS.CheckCreditDynMark("dm-" + mId, "pw", true));
            mSMS.SendSMSDynMark("dm-" + mId, "pw", "447700900123", "Your MOT is due", "Garage");
            Assert.Equal(4m, mSMS.CheckCreditDynMark("dm-" + mId, "pw", true));
            Assert.Throws<Exception>(() => mSMS.CheckCreditDynMark("dm-" + mId, "wrong", true));
        }

        [Fact]
        public void DotdigitalSendLowersTheCredit()
        {
            WebStub.Post("_admin/sms/accounts", "{\"provider\":\"dotdigital\",\"user\":\"dd-" + mId + "\",\"password\":\"pw\",\"apiSpaceId\":\"space-" + mId + "\",\"token\":\"tok\",\"balance\":2}");
            Assert.Equal(2m, mSMS.CheckCreditSdotdigital("dd-" + mId, "pw", true));
            Assert.False(string.IsNullOrEmpty(mSMS.SendSMSdotdigital("space-" + mId, "tok", "447700900123", "Your MOT is due", "Garage")));
            Assert.Equal(1m, mSMS.CheckCreditSdotdigital("dd-" + mId, "pw", true));
        }

        [Fact]
        public void NoCreditStopsTheSend()
        {
            WebStub.Post("_admin/sms/accounts", "{\"provider\":\"clockwork\",\"key\":\"empty-" + mId + "\",\"balance\":0}");
            Assert.Equal(0m, mSMS.CheckBalance("empty-" + mId, false));
            Assert.Contains("SMS credits not available", Assert.Throws<Exception>(() => mSMS.CheckBalance("empty-" + mId, true)).Message);
            Assert.Contains("Insufficient credit", Assert.Throws<Exception>(() => mSMS.SendSMS("empty-" + mId, "447700900123", "Hi", "Garage")).Message);
        }
    }
}
