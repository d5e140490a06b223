using Microsoft.AspNetCore.Http;
using Microsoft.IdentityModel.Tokens;
using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace Services
{
    public class Helper
    {
        public JWT JwtConfig { get; }
        public AppSettingsHelper AppSettingsHelper { get; }

        private static IHttpContextAccessor _httpContextAccessor;

        private HttpContext CurrentContext
        {
            get
            {
                return _httpContextAccessor.HttpContext;
            }
        }

        private cl_RechteCode permissionSrv = new cl_RechteCode();

        public Helper()
        {

        }

        public Helper(JWT jwtConfig, AppSettingsHelper appSettingsHelper)
        {
            JwtConfig = jwtConfig;
            AppSettingsHelper = appSettingsHelper;

            if (AppSettingsHelper.ReadAppSetting<bool>("Encrypted", false))
            {
                JwtConfig.Secret = AppSettingsHelper.GetDecryptedAppSetting(JwtConfig.Secret);
            }
        }

        public static string createMD5Hash(string text, bool isPassword = true)
        {
            using (MD5CryptoServiceProvider md5Hash = new MD5CryptoServiceProvider())
            {
                byte[] data = Encoding.Default.GetBytes(isPassword ? "USERPW" + text : text);
                byte[] mBytes = md5Hash.ComputeHash(data);

                var builder = new StringBuilder();
                if (isPassword)
                    builder.Append("~X");
                for (int i = 0; i < mBytes.Length; i++)
                {
                    builder.Append(mBytes[i].ToString("X2"));
                }
                return builder.ToString().ToUpper();
            }
        }

        public async Task<string> generateToken(int id, string firstName, string lastName, string userName, string deviceDescription, string uid, bool isRefreshToken = false, bool isPasswordRecovery = false, bool isDesktop = false)
        {
            List<Claim> claimsList = new List<Claim> {
                new Claim("firstName", firstName),
                new Claim("lastName", lastName),
                new Claim("id", id.ToString()),
                new Claim("userName", userName),
                new Claim("deviceUID", uid),
                new Claim("deviceDescription", deviceDescription)
            };

            if (isPasswordRecovery)
            {
                claimsList.Add(new Claim("role", "passwordRecovery"));
                claimsList.Add(new Claim("isPasswordRecovery", "true"));
            }
            else
            {
                if (isDesktop)
                {
                    claimsList.Add(new Claim("role", "TicketsystemDesktop"));
                }
                else
                {
                    claimsList.Add(new Claim("role", "employee"));
                    if (AppVersionHigherOrEqualsThan("1.6.0"))
                    {
                        cl_Rechte[] rechte = await permissionSrv.GetRechteFromMitarbeiter(id);
                        if (cl_RechteCode.RechtFür("Zugriff auf Einstellungen", rechte))
                            claimsList.Add(new Claim("role", "access_settings"));

                        if (!cl_RechteCode.RechtFür("Nur eigene Arbeitszeit sehen", rechte))
                            claimsList.Add(new Claim("role", "see_other_worktimes"));
                    }
                }
            }

            JwtSecurityTokenHandler tokenHandler = new JwtSecurityTokenHandler();
            byte[] key = Encoding.ASCII.GetBytes(JwtConfig.Secret);

            SecurityTokenDescriptor tokenDescriptor = new SecurityTokenDescriptor
            {
                Subject = new ClaimsIdentity(claimsList.ToArray()),
                Expires = !isRefreshToken ? !isPasswordRecovery ? DateTime.UtcNow.AddMinutes(10) : DateTime.UtcNow.AddHours(1) : DateTime.UtcNow.AddYears(1),
                Issuer = JwtConfig.Issuer,
                SigningCredentials = new SigningCredentials(new SymmetricSecurityKey(key), SecurityAlgorithms.HmacSha256Signature)
            };

            SecurityToken token = tokenHandler.CreateToken(tokenDescriptor);
            return tokenHandler.WriteToken(token);
        }

        public string generateCustomerToken(int id, string username, string firstName, string lastName, bool isRefreshToken = false, bool isPasswordToken = false, bool isPasswordRecovery = false)
        {
            Claim[] claimsList = new Claim[]
          {
                           new Claim("userName", username),
                           new Claim("id", id.ToString()),
                           new Claim("firstName", firstName),
                           new Claim("lastName", lastName),
                           new Claim("role", isPasswordToken ? "passwordCustomer" :  isPasswordRecovery ? "passwordRecoveryCustomer" : "customer"),
                           isPasswordRecovery ? new Claim("isPasswordRecovery", "true") : null
          };

            JwtSecurityTokenHandler tokenHandler = new JwtSecurityTokenHandler();
            byte[] key = Encoding.ASCII.GetBytes(JwtConfig.Secret);

            SecurityTokenDescriptor tokenDescriptor = new SecurityTokenDescriptor
            {
                Subject = new ClaimsIdentity(claimsList),
                Expires = !isRefreshToken ? isPasswordToken ? DateTime.UtcNow.AddDays(1) : DateTime.UtcNow.AddMinutes(30) : DateTime.UtcNow.AddDays(1),
                Issuer = JwtConfig.Issuer,
                SigningCredentials = new SigningCredentials(new SymmetricSecurityKey(key), SecurityAlgorithms.HmacSha256Signature)
            };

            SecurityToken token = tokenHandler.CreateToken(tokenDescriptor);
            return tokenHandler.WriteToken(token);
        }

        public static void configJwt(IHttpContextAccessor httpContextAccessor)
        {
            _httpContextAccessor = httpContextAccessor;
        }

        public string getTokenString() => CurrentContext.Request.Headers["Authorization"].ToString().Replace("Bearer ", "");
        public int getIdFromJWT() => Convert.ToInt32(CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "id").Value);
        public string getFirstNameFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "firstName").Value;
        public string getLastNameFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "lastName").Value;
        public string getUserNameFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "userName").Value;
        public string getDeviceUIDFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "deviceUID").Value;
        public string getDeviceDescriptionFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "deviceDescription").Value;
        public string getIsPasswordRecoveryFromJWT() => CurrentContext.User.Claims.FirstOrDefault(u => u.Type == "isPasswordRecovery").Value;
        public bool userIsInRole(string role) => CurrentContext.User.IsInRole(role);

        public static int getStatusIdByText(string state)
        {
            switch (state)
            {
                case "open":
                    return 1;
                case "wait":
                    return 2;
                case "finish":
                    return 3;
                default:
                    return 0;
            }
        }

        public static string getPriorityText(int id)
        {
            switch (id)
            {
                case 1:
                    return "Niedrig";
                case 2:
                    return "Mittel";
                default:
                    return "Hoch";
            }
        }

        public static bool AppVersionHigherOrEqualsThan(string version)
        {
            var versionHeader = (string)_httpContextAccessor.HttpContext.Request.Headers["App-Version"];
            if (string.IsNullOrEmpty(versionHeader))
                return false;

            var higher = new Version(versionHeader).CompareTo(new Version(version));
            if (higher > 0)
                return true;
            else if (higher < 0)
                return false;

            return true;
        }
    }
}
