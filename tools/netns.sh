#!/bin/bash
# Runs the command given inside a network namespace of its own: lo up and a veth pair
# (10.77.0.1/24, 10.77.0.2/24), so ElveNix's subnet broadcasts never reach this machine's LAN.
# 10.88.0.1 on lo stands for a station outside those subnets, as over a VPN. /sys is mounted
# afresh so that the namespace's own interfaces, and their state, are what the program sees.
exec unshare -n -m bash -c '
  mount -t sysfs sysfs /sys
  ip link set lo up && ip addr add 10.88.0.1/32 dev lo
  ip link add veth0 type veth peer name veth1
  ip addr add 10.77.0.1/24 dev veth0 && ip addr add 10.77.0.2/24 dev veth1
  ip link set veth0 up && ip link set veth1 up
  for i in $(seq 20); do grep -qx up /sys/class/net/veth1/operstate && break; sleep 0.1; done
  exec "$@"' netns "$@"
