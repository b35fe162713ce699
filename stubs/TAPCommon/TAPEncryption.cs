// Stand-in for TAPEncryption in Galtarix.TAPCommon, which is not here: AES encryption of the
// constant texts of a setup, keyed by an object ID that each setup keeps in its custom
// properties ("ObjectID") and that release reads back.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Galtarix.ReleaseLib;
using Galtarix.TAPCommon.TAPLib;

namespace Galtarix.TAPCommon.TAPEncryption
{
    public class AscentDataCrypto
    {
        private const string ObjectIdProperty = "ObjectID";
        private readonly IReleaseSetupDataNet m_oSetupData;
        private readonly IReleaseDataNet m_oReleaseData;
        private readonly string m_strObjectId;

        public AscentDataCrypto(IReleaseSetupDataNet oSetupData)
        {
            m_oSetupData = oSetupData;
            m_strObjectId = CustomPropsUtil.ReadCustomProperty(oSetupData.CustomProperties, ObjectIdProperty);
            if (m_strObjectId == "") m_strObjectId = Guid.NewGuid().ToString();
        }

        /// <summary>Release data changes per document, so its object ID is read at each use.</summary>
        public AscentDataCrypto(IReleaseDataNet oReleaseData) { m_oReleaseData = oReleaseData; }

        private string ObjectId
        {
            get { return m_strObjectId ?? CustomPropsUtil.ReadCustomProperty(m_oReleaseData.CustomProperties, ObjectIdProperty); }
        }

        public void SaveObjectID()
        {
            CustomPropsUtil.WriteCustomProperty(m_oSetupData.CustomProperties, ObjectIdProperty, m_strObjectId);
        }

        private Aes CreateAes()
        {
            var oAes = Aes.Create();
            using (var oSha = SHA256.Create()) oAes.Key = oSha.ComputeHash(Encoding.UTF8.GetBytes(ObjectId));
            return oAes;
        }

        public string Encrypt(string strText)
        {
            using (var oAes = CreateAes())
            using (var oStream = new MemoryStream())
            {
                oStream.Write(oAes.IV, 0, oAes.IV.Length);
                using (var oCrypto = new CryptoStream(oStream, oAes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    byte[] aBytes = Encoding.UTF8.GetBytes(strText);
                    oCrypto.Write(aBytes, 0, aBytes.Length);
                }
                return Convert.ToBase64String(oStream.ToArray());
            }
        }

        public string Decrypt(string strEncrypted)
        {
            byte[] aBytes = Convert.FromBase64String(strEncrypted);
            using (var oAes = CreateAes())
            {
                oAes.IV = aBytes.Take(16).ToArray();
                using (var oDecryptor = oAes.CreateDecryptor())
                    return Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(aBytes, 16, aBytes.Length - 16));
            }
        }
    }
}
