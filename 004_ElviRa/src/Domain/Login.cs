using System;
using ElviRa.Relational;

namespace ElviRa.Domain
{
    public class Login
    {
        public Variable memberId_variable;
        public int? MemberId
        { 
            get {
                if (memberId_variable.Value == DB.Null )return null;
                return (int) memberId_variable.Value;
            }
        }
        public Variable username_variable;
        public string Username
        {
            get
            {
                return username_variable.Value.ToString();
            }
        }
        public Variable email_variable;
        public string Email
        {
            get
            {
                return email_variable.Value.ToString();
            }
        }
        public void SetupForBatch(Batch batch)
        {
            memberId_variable = batch.OutputParameter("memberid", System.Data.DbType.Int32);
            username_variable = batch.OutputParameter("username", System.Data.DbType.String);
            email_variable = batch.OutputParameter("email", System.Data.DbType.String);
        }
    }
}
