// The program's settings and resources namespace (Global.cs imports it); Setup keeps no settings or resources.
namespace Setup.Properties
{
}
