Imports Amazon.S3.Transfer
Imports Amazon.S3
Imports Amazon.Runtime

Public Class S3Stream
    ''' <summary>
    ''' Opens an S3 object as a readable stream, with the credentials, endpoint, bucket and key all
    ''' taken from the URI.
    ''' </summary>
    Public Shared Function OpenS3Stream(uri As System.Uri) As System.IO.Stream
        Dim returnStream As System.IO.Stream
        Try
            ' Get S3 object url in the form "s3://accessKeyId:accessKeySecret@serviceURL/bucket/filePath", (Uri Encoded but not-split)
            '   accessKeyId - is AWS access key ID (get this from IAM user)
            '   accessKeySecret - The AWS Secret key. Note: AWS secret could start with "/" character. This will result in invalid URL, therefore secret key must be URI encoded
            '   serviceURL - virtual-hosted-style URL,
            '                for example "bucketname.s3.amazonaws.com", "bucketname.s3.us.amazonaws.com", "bucketname.s3.us-west-1.amazonaws.com" etc. 
            '   bucket/filePath  - case sensitive bucket name and file with path (url separated), for example "bucketname1/file1.gz". 
            ' Example: s3://ACCESS_KEY_ID:SECRET_ACCESS_KEY@s3.us-east-1.amazonaws.com/bucketLogs/applog.gz
            ' All components must be url encoded (more http://blogs.aws.amazon.com/security/post/Tx3D6U6WSFGOK2H/A-New-and-Standardized-Way-to-Manage-Credentials-in-the-AWS-SDKs) 

            ' Decode access key ID and secret key
            If String.IsNullOrEmpty(uri.UserInfo) OrElse Not uri.UserInfo.Contains(":") Then Throw New Exception("There are no URI encoded AWS access key and secret access key in the URI (separated with :)")
            ' Only the first two parts of the split are used, so a colon in the secret must be
            ' percent-encoded. Decoding turns "Secret%2BKey" into "Secret+Key".
            Dim awsAccessKeyId As String = System.Uri.UnescapeDataString(uri.UserInfo.Split(":")(0))
            Dim awsSecretKey As String = System.Uri.UnescapeDataString(uri.UserInfo.Split(":")(1))

            ' Init client config (aws: https://docs.aws.amazon.com/general/latest/gr/rande.html#s3_region)
            ' If you get 301 error (PermanentRedirect), then change the URL, see possible solutions: https://stackoverflow.com/a/25703133
            Dim config = New AmazonS3Config()
            ' The endpoint is https on the URI host; a URI with a port (a local S3 server) is reached
            ' over http on that host and port.
            config.ServiceURL = If(uri.IsDefaultPort, "https://" + uri.Host, "http://" + uri.Authority) ' (default: "s3.amazonaws.com")
            config.UseAccelerateEndpoint = False
            config.DisableLogging = True
            config.SignatureVersion = 4
            ' The path is split at the first slash: "/bucketLogs/dir/applog.gz" gives bucket
            ' "bucketLogs" and key "dir/applog.gz". With no slash after the bucket, IndexOf
            ' returns -1 and Substring throws.
            Dim localPath As String = uri.LocalPath.TrimStart("/")
            Dim bucketName As String = localPath.Substring(0, localPath.IndexOf("/"))
            Dim filePath As String = localPath.Substring(localPath.IndexOf("/") + 1)

            Dim client As New AmazonS3Client(awsAccessKeyId:=awsAccessKeyId, awsSecretAccessKey:=awsSecretKey, clientConfig:=config)

            ' Open a Stream; the caller reads data and closes it afterwards
            returnStream = New TransferUtility(client).OpenStream(bucketName, filePath)
        Catch ex As Exception
            ' Every failure, including SDK errors, reaches the caller as a plain Exception that
            ' carries the original message plus the URI format help.
            Throw New Exception(ex.Message +
                                ". To open S3 stream you need to provide valid URI. Valid S3 URL includes: AWS access key ID, secret key (separated with : and URI encoded)," &
                                " then @, then AWS service URL with region, then bucket-name and local file path (separated with / and case sensitive)." &
                                " For example: s3://acckeyid:Secret%2BKey@s3.us-east-1.amazonaws.com/bucketLogs/applog.gz")
        End Try
        Return returnStream
    End Function
End Class
