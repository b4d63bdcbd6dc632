using System.Data;
using ElviRa.Data;
using ElviRa.Relational;

namespace ElviRa.Domain
{
    public class LoginGetService : ILoginGetService
    {
        private readonly IDataStore _dataStore;
        private const string ResetKeyHashColumn = "ResetKeyHash";
        
        public LoginGetService(IDataStore dataStore)
        {
            _dataStore = dataStore;
        }

        public Login GetUserInfoForReset(string usernameOrEmail)
        {
            var relationalBatch = new Batch();
            var loginResult = new Login();
            loginResult.SetupForBatch(relationalBatch);
            var select = new SimpleSelectStatement();
            var fromLogin = select.From("Login");
            select.Assign(loginResult.username_variable, fromLogin["Username"]);
            select.Assign(loginResult.memberId_variable, fromLogin["ID"]);
            fromLogin.OnFieldEqual("IsLoginDisabled", Expression.Zero());
            var join = fromLogin.Join("Member_Now");
            join.OnFieldsEqual("ID", "ID");
            var secondJoin = join.Join("String");
            select.Assign(loginResult.email_variable, secondJoin["Value"]);
            secondJoin.OnFieldsEqual("ID", "Email"); 
            select.Where(fromLogin["Username"].EqualTo(usernameOrEmail)
                .Or(secondJoin["Value"].EqualTo(usernameOrEmail)));
            relationalBatch.Statements.Add(select);

            lock (_dataStore)
            {
                _dataStore.Execute(relationalBatch);
            }

            return loginResult;
        }
        // Declare and add to the batch a count query
        public int GetNumberOfLogins(string usernameOrEmail) 
        {
            var relationalBatch = new Batch();
            var select = new SimpleSelectStatement();
            
            relationalBatch.Statements.Add(select);
            
            // Get only from the Login table, where a matching Member record exists
            var fromLogin = select.From("Login"); 
            fromLogin.OnFieldEqual("IsLoginDisabled", Expression.Zero());
            var join = fromLogin.Join("Member_Now");
            join.OnFieldsEqual("ID", "ID");
            var secondJoin = join.Join("String");
            secondJoin.OnFieldsEqual("ID", "Email"); 
            select.Where(fromLogin["Username"].EqualTo(usernameOrEmail)
                .Or(secondJoin["Value"].EqualTo(usernameOrEmail)));
            
            relationalBatch.Statements.Add(select); 
            
            // Count is added after setting the select statement, as a batch output parameter
            var variable = relationalBatch.OutputParameter("activecount", DbType.Int32);
            select.Assign(variable, Expression.Count());
            
            lock (_dataStore)
            {
                _dataStore.Execute(relationalBatch);
            }
            
            // Retrieve count from variable here. Batch executed in the lock
            return (int)variable.Value;
        }

        // Run a query against the Login table
        public Login GetUserById(int userId)
        {
            var relationalBatch = new Batch();
            var loginResult = new Login();
            loginResult.SetupForBatch(relationalBatch);
            var selectLogin = new SimpleSelectStatement();
            var fromLogin = selectLogin.From("Login");
            selectLogin.Assign(loginResult.memberId_variable, fromLogin["ID"]);
            selectLogin.Assign(loginResult.username_variable, fromLogin["Username"]);
            fromLogin.OnFieldEqual("ID", userId);
            fromLogin.OnFieldEqual("IsLoginDisabled", Expression.Zero());
            relationalBatch.Statements.Add(selectLogin);
            
            lock (_dataStore)
            {
                _dataStore.Execute(relationalBatch);
            }
            
            return loginResult;
        }
        
        public byte[] GetResetKeyHash(int userId)
        {
            var relationalBatch = new Batch();
            var select = new SimpleSelectStatement();

            var variable = relationalBatch.OutputParameter(ResetKeyHashColumn, DbType.Binary);
            
            var fromLogin = select.From("Login");
            fromLogin.OnFieldEqual("ID", userId);
            fromLogin.OnFieldEqual("IsLoginDisabled", Expression.Zero()); 
            select.Assign(variable, fromLogin[ResetKeyHashColumn]);

            relationalBatch.Statements.Add(select); 
            
            lock (_dataStore)
            {
                _dataStore.Execute(relationalBatch);
            }

            return variable.Value as byte[];
        }  
    }
}
