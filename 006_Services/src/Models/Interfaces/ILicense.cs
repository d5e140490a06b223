/*
 * Declares the license contract: adding and releasing per-user licenses, checking licensed
 * features, and async storing and removal of device logins, plus a flag set of licensable
 * features.
 */
using System;
using Models.Licence;
using Services;
using System.Threading.Tasks;

[Flags]
public enum Features
{
    CustomerLogin = 1,
    multiMandant_Customer = 2,
}

namespace Models.Interfaces
{
    public interface ILicense
    {
        QueryResponse<object> AddUser(int userId, string userName);
        bool releaseLicense(int userId);
       bool isFeatureActive(Features feature);
       Task<QueryResponse<LicenseLogin[]>> addUserLoginToDataBase(int userId, string deviceDescription, string generatedUID);

       Task<QueryResponse<object>> removeDeviceFromDB(int id);
       Task<QueryResponse<object>> removeDeviceFromDbByUid();
    }
}
