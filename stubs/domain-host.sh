#!/usr/bin/env bash
# Stand-in for the domain's controller and for the Windows domain membership of this machine.
# Starts a real Samba Active Directory domain controller (Debian's samba-ad-dc) on loopback,
# provisioned afresh into its own folder when none answers yet, makes this machine a member of
# its domain in the system smb.conf (which Samba's libnetapi reads for NetGetJoinInformation),
# and makes the hosts file resolve the domain's names to this machine, as the domain's DNS would.
# Prints the DomainPath, UserName and Password that a caller puts into DomainConnectSettings.
# Needs root and Debian's samba, samba-ad-dc, samba-ad-provision and ldap-utils.
set -euo pipefail
dir=${VELLA_DC_DIR:-/var/lib/vellavia-dc}
realm=VELLA.TEST
domain=VELLA
dns=vella.test
base=DC=vella,DC=test
password=Vella.Host.2026

answers() {
  ldapsearch -x -H "ldap://127.0.0.1" -D "Administrator@$dns" -w "$password" -b "$base" -s base dn >/dev/null 2>&1
}

if ! answers; then
  pkill -x samba 2>/dev/null && sleep 1 || true
  rm -rf "$dir"
  mkdir -p "$dir/etc"
  : >"$dir/etc/smb.conf"
  samba-tool domain provision -s "$dir/etc/smb.conf" --targetdir="$dir" \
    --realm="$realm" --domain="$domain" --adminpass="$password" \
    --server-role=dc --dns-backend=NONE --host-ip=127.0.0.1 \
    --option="interfaces = lo" --option="bind interfaces only = yes" >"$dir/provision.log" 2>&1
  # Simple binds and password sets over plain LDAP, as the library makes them.
  sed -i 's/^\[global\]$/[global]\n\tldap server require strong auth = no/' "$dir/etc/smb.conf"
  samba -s "$dir/etc/smb.conf"
  for _ in $(seq 60); do answers && break; sleep 1; done
  answers || { echo "the domain controller does not answer; see $dir/provision.log and /var/log/samba" >&2; exit 1; }
fi

# This machine as a member of the domain, for libnetapi's NetGetJoinInformation.
mkdir -p /etc/samba
cat >/etc/samba/smb.conf <<CONF
[global]
	workgroup = $domain
	realm = $realm
	security = ads
CONF

# The domain's names resolve to this machine.
grep -q " $dns vella\$" /etc/hosts 2>/dev/null || echo "127.0.0.1 $dns vella" >>/etc/hosts

echo "DomainPath=LDAP://$dns/$base"
echo "UserName=Administrator@$dns"
echo "Password=$password"
