#!/bin/sh
# Builds everything, then runs all tests in a network namespace of their own (loopback only,
# multicast routed to it) under Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build All.slnx
unshare -n sh -c 'ip link set lo up && ip link set lo multicast on && ip route add 224.0.0.0/4 dev lo && xvfb-run -a dotnet test All.slnx --no-build'
