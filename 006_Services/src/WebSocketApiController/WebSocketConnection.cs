/*
 * Tracks who is present in ticket groups and relays real-time events between connected clients.
 * JoinTicketGroup adds the caller to a SignalR group and records a member entry built from JWT
 * claims in the static groupMembers map. LeaveGroup and OnDisconnectedAsync both route through
 * RemoveUserfromTicketGroup, which removes those entries and tells the remaining members. Group
 * events use the group name itself as the client event name, with a SocketMessageData envelope
 * whose eventName ("Joined", "Left", "NewWorkstepContent") tells them apart.
 */
using TelviMex.Basic;
using Microsoft.AspNetCore.SignalR;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace WebSocketApiController
{

        /// <summary>
        /// Envelope for every hub message; sender is only filled by SendTicketMessage, and complete
        /// stays false unless a method sets it.
        /// </summary>
        public struct SocketMessageData<T>
        {
            public T data { get; set; }

            public string sender { get; set; }
            public string eventName { get; set; }
            public bool complete { get; set; }
        }

        /// <summary>
        /// One recorded group member; removal matches on connectionId, so one user with two
        /// connections appears as two entries.
        /// </summary>
        public struct SocketTicketUser
        {
            public int userId { get; set; }
            public string connectionId { get; set; }
            public string firstName { get; set; }
            public string lastName { get; set; }
        }
        

        public class WebSocketConnection : Hub
        {
            public Services.Helper Helper { get; }
            public WebSocketConnection(Services.Helper helper)
            {
                Helper = helper;
            }


            

            /// <summary>
            /// Clients can pass the returned id to others so they can be reached through
            /// SendTicketMessage or SendNotificationToUser.
            /// </summary>
            public string GetConnectionId() => Context.ConnectionId;

            // Called when a new client has connected to a hub
            public override async Task OnConnectedAsync()
            {
                await base.OnConnectedAsync();
                // Goes to every client, including the one that just connected.
                await Clients.All.SendAsync("UserConnected", Context.ConnectionId);
            }

            // Called when an existing client connection to a hub is terminated cleanly (using Stop() on a SignalR client connection object), or uncleanly
            // (browser window closed or network dies)
            public override async Task OnDisconnectedAsync(Exception exception)
            {
                // Remove User from all Ticket Groups
                await RemoveUserfromTicketGroup(Context.ConnectionId);

                // The base call runs only after the member entries are gone and "Left" has been
                // sent.
                await base.OnDisconnectedAsync(exception);
            }
            
            // Send a message when an event happens on the server to a single user (eg. new ticket allocated)
            public async Task SendNotificationToUser(string EventName, string ConnectionId, string SocketMessageData)
            {
                // Clients is only assigned when SignalR invokes the hub; on any other instance
                // this returns without sending.
                if(Clients == null)
                {
                    return;
                }

                // The payload string is forwarded unchanged, so the caller must serialize it
                // beforehand.
                await Clients.Client(ConnectionId).SendAsync(EventName, SocketMessageData);
            }

           


            /********* Sockets for Tickets ***********/
            // Shared by all hub calls, which run on different threads: every access locks it.
            private static Dictionary<string, List<SocketTicketUser>> groupMembers = new Dictionary<string, List<SocketTicketUser>>();
            public async Task JoinTicketGroup(string groupName)
            {
                // SignalR group membership and the groupMembers record are separate and must both
                // be updated.
                await Groups.AddToGroupAsync(Context.ConnectionId, groupName);
                var UserData = new SocketTicketUser()
                {
                    userId = Helper.getIdFromJWT(),
                    connectionId = Context.ConnectionId,
                    firstName = Helper.getFirstNameFromJWT(),
                    lastName = Helper.getLastNameFromJWT()
                };

                


                lock (groupMembers)
                {
                    // The first joiner creates the list; joining twice from one connection adds a
                    // second entry.
                    if (!groupMembers.ContainsKey(groupName))
                    {
                        groupMembers[groupName] = new List<SocketTicketUser>();
                    }
                    groupMembers[groupName].Add(UserData);
                }



                // The joiner does not receive its own "Joined" event, only the other members do.
                await Clients.OthersInGroup(groupName).SendAsync(groupName, new SocketMessageData<object>() { data = UserData, eventName = "Joined", complete = true});
            }

            public async Task LeaveGroup(string groupName)
            {
                await Groups.RemoveFromGroupAsync(Context.ConnectionId, groupName);

                // Only "ticket_" groups are cleaned here; entries recorded for other names stay
                // until the connection disconnects.
                if (groupName.StartsWith("ticket_"))
                {
                    await RemoveUserfromTicketGroup(Context.ConnectionId, groupName);
                }
            }

            /// <summary>
            /// Removes the connection from the given group, or from every group when none is given.
            /// </summary>
            private async Task RemoveUserfromTicketGroup(string connectionId, string groupName = null)
            {
                List<KeyValuePair<string, List<SocketTicketUser>>> entries;
                // The matching entries are copied under the lock because the awaits below cannot
                // run inside a lock statement.
                lock (groupMembers) entries = groupMembers.Where(e => groupName == null || e.Key == groupName).ToList();
                foreach (var entry in entries)
                {
                    int index;
                    lock (groupMembers)
                    {
                        // Only the first entry for this connection is removed from each group.
                        index = entry.Value.FindIndex(v => v.connectionId == connectionId);
                        if (index > -1)
                        {
                            entry.Value.RemoveAt(index);
                            // Remove the list if membership is 0
                            if (entry.Value.Count == 0)
                            {
                                // Dropping the emptied list stops keys for empty groups from
                                // piling up; the next join recreates it.
                                groupMembers.Remove(entry.Key);
                            }
                        }
                    }
                    // "Left" is sent only when an entry was actually removed.
                    if (index > -1)
                    {

                        // This payload names the user field "id", while "Joined" sends the
                        // SocketTicketUser with "userId".
                        await Clients.OthersInGroup(entry.Key).SendAsync(entry.Key, new SocketMessageData<object>() {
                            data = new
                            {
                                id = Helper.getIdFromJWT(),
                                firstName = Helper.getFirstNameFromJWT(),
                                lastName = Helper.getLastNameFromJWT()
                            },
                            eventName = "Left",
                            complete = true
                        });
                    }
                }
            }

            /// <summary>
            /// sender is the caller's connection id, so the recipient can reply with it as the
            /// target.
            /// </summary>
            public async Task SendTicketMessage(string connectionId, string message) => await Clients.Client(connectionId).SendAsync("TicketMessage", (new SocketMessageData<string>() { data = message, sender = Context.ConnectionId, eventName= "TicketMessage" }));

            /// <summary>
            /// Goes to every other connection, not just members of one group.
            /// </summary>
            public async Task BoardItemChanged(int TicketId, int StatusId, int Position)
            {
                await Clients.Others.SendAsync("BoardItemChanged", new SocketMessageData<object>() {
                    data = new { TicketId, StatusId, Position },
                    eventName = "BoardItemChanged",
                    complete = true
                });
            }

            public List<SocketTicketUser> GetTicketGroupMembers(string groupName)
            {
                lock (groupMembers)
                {
                    if (groupMembers.ContainsKey(groupName))
                    {
                        // A copy is returned so callers can enumerate it outside the lock; an
                        // unknown group yields an empty list.
                        return groupMembers[groupName].ToList();
                    }
                }
                return new List<SocketTicketUser>();
            }

            public async Task NewWorkstepContent(string GroupName, int WorkstepId, int ContentId)
            {
                
                // Follows the same pattern as "Joined"/"Left": the event name is the group name
                // and the caller is excluded.
                await Clients.OthersInGroup(GroupName).SendAsync(GroupName, new SocketMessageData<object>() {
                    data = new {
                        WorkstepId,
                        ContentId,
                    },
                    eventName = "NewWorkstepContent",
                    complete = true
                });
            }

        }
    
}
