// Stand-in for Amazon.CognitoIdentity.CognitoAWSCredentials: sign-in to an identity pool. It
// returns fixed test credentials, which the local S3 server accepts.
using Amazon;
using Amazon.Runtime;

namespace Amazon.CognitoIdentity
{
    public class CognitoAWSCredentials : AWSCredentials
    {
        public CognitoAWSCredentials(string identityPoolId, RegionEndpoint region) { }

        public override ImmutableCredentials GetCredentials() => new ImmutableCredentials("testing", "testing", null);
    }
}
