/*
 * Runs VimCredentialManager against the database that VMwareTestSupport.EnsureDatabase prepares.
 * The first test takes a credential through add, update, reads by id, by description and by a
 * batch of ids, and delete. The second overwrites a stored password with data that cannot be
 * decrypted. It then checks which calls throw, which skip the record and which return it without a
 * password, and that an update makes it readable again. Descriptions made from new GUIDs keep the
 * tests from seeing each other's rows.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Contract;
using Xunit;

namespace ValteMex.Tests.VMware
{
	public class CredentialTests
	{
		[Fact]
		public void VimCredentialsAreAddedReadUpdatedAndDeleted()
		{
			VMwareTestSupport.EnsureDatabase();
			var manager = new VimCredentialManager();
			string name = "vc-" + Guid.NewGuid().ToString("N");
			var credential = new Credential { Description = name, Username = "admin", Password = "first" };
			manager.AddCredential(credential);
			// AddCredential writes the new database id back into the object passed in.
			Assert.True(credential.ID > 0);

			credential.Password = "second";
			manager.UpdateCredential(credential);
			var read = manager.GetCredential(credential.ID);
			Assert.Equal(new[] { name, "admin", "second" }, new[] { read.Description, read.Username, read.Password });
			Assert.Equal(credential.ID, Assert.Single(manager.GetCredentials(name)).ID);
			// The batch lookup returns one entry per requested id. An unknown id gives an entry
			// with a null Username instead of being dropped.
			var filled = manager.GetCredentials(new[] { new Credential { ID = credential.ID }, new Credential { ID = int.MaxValue } }).ToList();
			Assert.Equal(new[] { "admin", null }, filled.Select(c => c.Username));

			manager.DeleteCredential(credential);
			Assert.Empty(manager.GetCredentials(name));
			// Reading a deleted id throws rather than returning null.
			Assert.ThrowsAny<Exception>(() => manager.GetCredential(credential.ID));
		}

		[Fact]
		public void CredentialsThatCannotBeDecryptedAreReportedAsCorrupted()
		{
			VMwareTestSupport.EnsureDatabase();
			var manager = new VimCredentialManager();
			var credential = new Credential { Description = "broken-" + Guid.NewGuid().ToString("N"), Username = "root", Password = "pw" };
			manager.AddCredential(credential);
			// The stored password is overwritten directly in SQL, so decryption fails for this row
			// only.
			VMwareTestSupport.Sql("UPDATE Credential SET Password = @p0 WHERE ID = @p1", Convert.ToBase64String(new byte[48]), credential.ID);
			try
			{
				Assert.True(manager.ExistsCorruptedCredentials());
				Assert.Throws<CryptographicException>(() => manager.GetCredential(credential.ID));
				// GetCredentials leaves the broken row out, while the CorruptedIncluded variants
				// keep it with a null password.
				Assert.DoesNotContain(manager.GetCredentials(), c => c.ID == credential.ID);
				Assert.Null(manager.GetCredentialCorruptedIncluded(credential.ID).Password);
				Assert.Contains(manager.GetCredentialsCorruptedIncluded(), c => c.ID == credential.ID);

				// an update replaces the broken password
				credential.Password = "new";
				manager.UpdateCredential(credential);
				Assert.Equal("new", manager.GetCredential(credential.ID).Password);
			}
			finally
			{
				// Deleting in finally removes the row even when an assertion fails, so no
				// corrupted record stays behind for ExistsCorruptedCredentials in later runs.
				manager.DeleteCredential(credential.ID);
			}
		}
	}
}
