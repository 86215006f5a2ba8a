// The stand-in's telephony and message commands. A call is one CONNECTION row per leg: the legs
// of an internal call point at each other through PeerId; a leg without a peer talks to an
// outside number (its Number). Ending a leg writes a CONNECTIONHISTORY row for it.
using System;
using System.Linq;
using System.Xml.Linq;

namespace UCServer
{
    partial class Store
    {
        const string CONN = "CONNECTION", HIST = "CONNECTIONHISTORY";

        /// <summary>A command verb with its parameters (a raw packet, or dbCommand's inner Packet).</summary>
        object[] Command(Connection c, string verb, string entity, XElement a)
        {
            switch (verb.ToUpperInvariant())
            {
                case "DEVICELOGIN": return DeviceLogin(c, a, true);
                case "DEVICELOGOUT": return DeviceLogin(c, a, false);
                case "MAKECALL":
                    var dev = Device(a);
                    c.DeviceId = X.Str(dev, "Id");
                    return new object[] { new XElement("Id", MakeCall(dev, Need(a, "Destination"), X.Str(a, "NewConnectionId"))) };
                case "RING": return Ring(Need(a, "Destination"), Need(a, "From"), X.Str(a, "Name"));
                case "FEATURE": return Feature(Device(a), Need(a, "Feature"), X.Str(a, "State"), X.Str(a, "Destination"));
                case "PICKUP": return Pickup(Device(a), X.Str(a, "Destination"));
                case "RESET":
                    foreach (var leg in LegsOf(Device(a)).ToList()) if (Table(CONN).Contains(leg)) Hangup(leg);
                    return null;
                case "AGENTLOGIN":
                    Update("DEVICE", Device(a), ("Agent", X.Str(a, "Agent") == "" ? "1" : X.Str(a, "Agent")), ("AcdGroup", X.Str(a, "AcdGroup")));
                    return null;
                case "AGENTLOGOUT":
                    Update("DEVICE", Device(a), ("Agent", ""), ("AcdGroup", ""));
                    return null;
                case "ANSWER": return Answer(Leg(a));
                case "HANGUP": Hangup(Leg(a)); return null;
                case "HOLD": SetState(Leg(a), "HELD", "CONNECTED"); return null;
                case "UNHOLD": SetState(Leg(a), "CONNECTED", "HELD"); return null;
                case "DEFLECT": return Deflect(Leg(a), Need(a, "Destination"));
                case "TRANSFERBLIND": return Transfer(Leg(a), Need(a, "Destination"), false);
                case "TRANSFERVM": return Transfer(Leg(a), Need(a, "Destination"), true);
                case "SETUPTRANSFER":
                case "SETUPCONFERENCE": return SetupConsult(c, Leg(a), Need(a, "Destination"), X.Str(a, "NewConnectionId"));
                case "TRANSFERCANCEL": return TransferCancel(Leg(a), Consult(a));
                case "TRANSFERCOMPLETE": return TransferComplete(Leg(a), Consult(a));
                case "CONFERENCECOMPLETE": return ConferenceComplete(Leg(a), Consult(a));
                case "SENDDTMF":
                    var l = Leg(a);
                    Update(CONN, l, ("DTMF", X.Str(l, "DTMF") + Need(a, "DTMF")));
                    return null;
                case "RECORDSUSPEND": Update(CONN, Leg(a), ("Recording", "SUSPENDED")); return null;
                case "RECORDRESUME": Update(CONN, Leg(a), ("Recording", "ACTIVE")); return null;
                case "CREATEANDSEND":
                case "SEND": return SendMessage(c, X.Child(a, "Values") ?? a);
                default: throw Fail("COMMANDNOTSUPPORTED", "The stand-in does not know " + entity + " " + verb);
            }
        }

        static string Need(XElement a, string name)
        {
            var v = X.Str(a, name).Trim();
            if (v == "") throw Fail("MISSINGPARAMETER", name + " is missing");
            return v;
        }

        /// <summary>The DEVICE named by Id (its Id, or its ShortName for testers).</summary>
        XElement Device(XElement a)
        {
            string id = Need(a, "Id");
            return Find("DEVICE", id) ?? FindBy("DEVICE", "ShortName", id) ?? throw Fail("NOENTITY", "No device " + id);
        }

        /// <summary>A destination's device: a DEVICE ShortName, or a USER ShortName logged in on one.</summary>
        XElement DeviceFor(string destination) =>
            FindBy("DEVICE", "ShortName", destination.Trim())
            ?? Find("DEVICE", X.Str(FindBy("USER", "ShortName", destination.Trim()), "DeviceId"));

        XElement Leg(XElement a)
        {
            string id = X.Str(a, "Id"), callId = X.Str(a, "CallId");
            var leg = Find(CONN, id) ?? (id == "" ? FindBy(CONN, "CallId", callId) : null);
            return leg ?? throw Fail(id == "" && callId == "" ? "MISSINGPARAMETER" : "NOENTITY", "No connection " + id + callId);
        }

        XElement Consult(XElement a) => Find(CONN, Need(a, "ConsultId")) ?? throw Fail("NOENTITY", "No connection " + X.Str(a, "ConsultId"));

        XElement Peer(XElement leg) => Find(CONN, X.Str(leg, "PeerId"));
        XElement DeviceOf(XElement leg) => Find("DEVICE", X.Str(leg, "DeviceId"));
        System.Collections.Generic.IEnumerable<XElement> LegsOf(XElement dev) =>
            Table(CONN).Where(r => X.Eq(X.Str(r, "DeviceId"), X.Str(dev, "Id")));

        static string State(XElement leg) => X.Str(leg, "State").ToUpperInvariant();

        static void Require(XElement leg, params string[] states)
        {
            if (!states.Contains(State(leg)))
                throw Fail("WRONGSTATE", "The call is " + State(leg) + ", not " + string.Join(" or ", states));
        }

        /// <summary>Follows ForwardState from device to device; null with outside set when the
        /// forward leads out of the system.</summary>
        XElement Forwarded(XElement target, XElement caller, out string outside)
        {
            outside = "";
            for (int hop = 0; hop < 5; hop++)
            {
                string fwd = X.Str(target, "ForwardState").Trim();
                if (fwd == "") return target;
                var next = DeviceFor(fwd);
                if (next == null) { outside = fwd; return null; }
                if (next == caller) return target;
                target = next;
            }
            return target;
        }

        static XElement Party(string tel, string name) => new XElement("Contact", new XElement("Tel", tel), new XElement("Name", name));

        static XElement CallInfo(XElement caller, XElement called) =>
            new XElement("Call", new XElement("CallerContact", caller.Nodes()), new XElement("CalledContact", called.Nodes()),
                new XElement("DurationConnected", 0), new XElement("DurationRinging", 0),
                new XElement("DurationHeld", 0), new XElement("DurationOther", 0));

        /// <summary>A leg: Direction is N (internal), I or O; its Contact is the other party (Number) and its
        /// Call\Direction is O when this device placed the call, else I.</summary>
        XElement NewLeg(string id, XElement dev, string state, string direction, string number, XElement call,
                        string callId, string peerId, bool initiator) =>
            Insert(CONN, new XElement("Row", new XElement("Id", id == "" ? X.NewId() : id),
                new XElement("DeviceId", X.Str(dev, "Id")), new XElement("CallId", callId), new XElement("State", state),
                new XElement("Direction", direction), new XElement("Number", number), new XElement("Start", X.Now()),
                new XElement("PeerId", peerId), new XElement("Answered", state == "CONNECTED" ? 1 : 0),
                new XElement("Initiator", initiator ? 1 : 0),
                Party(number, X.Str(call, initiator ? "CalledContact\\Name" : "CallerContact\\Name")),
                new XElement(call.Name, call.Nodes(), new XElement("Direction", initiator ? "O" : "I"))));

        void SetState(XElement leg, string state, params string[] from)
        {
            if (from.Length > 0) Require(leg, from);
            Update(CONN, leg, r =>
            {
                X.Set(r, "State", state);
                if (state == "CONNECTED" || state == "CONFERENCED") X.Set(r, "Answered", 1);
            });
        }

        /// <summary>Removes a leg; with history, a CONNECTIONHISTORY row follows.</summary>
        void EndLeg(XElement leg, bool history)
        {
            Delete(CONN, leg);
            if (!history) return;
            DateTime.TryParse(X.Str(leg, "Start"), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var start);
            int seconds = Math.Max(0, (int)(DateTime.Now - start).TotalSeconds);
            bool missed = !X.IsTrue(X.Str(leg, "Answered")) && !X.IsTrue(X.Str(leg, "Initiator"));
            Insert(HIST, new XElement("Row", new XElement("Id", X.NewId()), new XElement("DeviceId", X.Str(leg, "DeviceId")),
                new XElement("CallHistoryId", X.Str(leg, "CallId")), new XElement("Start", X.Str(leg, "Start")),
                new XElement("Direction", X.Str(leg, "Direction")), new XElement("DurationTotal", seconds),
                new XElement("ContactTel", X.Str(leg, "Number")),
                new XElement("CallerContact", X.At(leg, "Call\\CallerContact")?.Nodes()),
                new XElement("CalledContact", X.At(leg, "Call\\CalledContact")?.Nodes()),
                new XElement("CallHistory", new XElement("CallerTel", X.Str(leg, "Call\\CallerContact\\Tel")),
                    new XElement("CalledTel", X.Str(leg, "Call\\CalledContact\\Tel")), new XElement("Missed", missed ? 1 : 0),
                    new XElement("Recorded", 0), new XElement("DurationTotal", seconds)),
                X.IsTrue(X.Str(leg, "Voicemail")) ? new XElement("Voicemail", 1) : null));
        }

        /// <summary>The devices' State follows their calls: ONHOOK, RINGING (only ringing calls), HELD (only
        /// held calls) or OFFHOOK; DirectionState is the Direction of the first call.</summary>
        void RecomputeDeviceStates()
        {
            foreach (var id in touchedDevices.ToList())
            {
                var dev = Find("DEVICE", id);
                if (dev == null) continue;
                var legs = LegsOf(dev).ToList();
                var states = legs.Select(State).ToList();
                string s = states.Count == 0 ? "ONHOOK" : states.All(x => x == "RINGING") ? "RINGING" : states.All(x => x == "HELD") ? "HELD" : "OFFHOOK";
                string direction = legs.Count == 0 ? "" : X.Str(legs[0], "Direction");
                if (!X.Eq(X.Str(dev, "State"), s) || !X.Eq(X.Str(dev, "DirectionState"), direction))
                    Update("DEVICE", dev, ("State", s), ("DirectionState", direction));
            }
        }

        object[] DeviceLogin(Connection c, XElement a, bool login)
        {
            string userId = X.Str(a, "Id") != "" ? X.Str(a, "Id") : c.UserId;
            var user = Find("USER", userId) ?? throw Fail("NOENTITY", "No user " + userId);
            var old = Find("DEVICE", X.Str(user, "DeviceId"));
            if (old != null) Update("DEVICE", old, ("UserId", ""), ("LoggedIn", ""));
            if (!login) { Update("USER", user, ("DeviceId", "")); return null; }
            var dev = Find("DEVICE", Need(a, "DeviceId")) ?? throw Fail("NOENTITY", "No device " + X.Str(a, "DeviceId"));
            var other = Find("USER", X.Str(dev, "UserId"));
            if (other != null && other != user) Update("USER", other, ("DeviceId", ""));
            Update("USER", user, ("DeviceId", X.Str(dev, "Id")));
            Update("DEVICE", dev, ("UserId", userId), ("LoggedIn", 1));
            c.DeviceId = X.Str(dev, "Id");
            return null;
        }

        /// <summary>Caller leg DIALTONE → RINGBACK; an internal destination gets a RINGING leg,
        /// an outside number answers at once, a DND device makes the caller's leg BUSY.</summary>
        string MakeCall(XElement dev, string destination, string newId)
        {
            var target = DeviceFor(destination);
            if (target == dev) throw Fail("WRONGSTATE", "A device cannot call itself");
            string outside = "";
            if (target != null) target = Forwarded(target, dev, out outside);
            string callId = X.NewId(), myTel = X.Str(dev, "ShortName");
            var call = CallInfo(Party(myTel, X.Str(dev, "Name")), Party(destination, X.Str(target, "Name")));
            var leg = NewLeg(newId, dev, "DIALTONE", target != null ? "N" : "O", destination, call, callId, "", true);
            string legId = X.Str(leg, "Id");
            if (target == null)
            {
                SetState(leg, "RINGBACK");
                SetState(leg, "CONNECTED");
            }
            else if (X.IsTrue(X.Str(target, "DndState")))
            {
                Update(CONN, leg, ("State", "DISCONNECTED"), ("Cause", "BUSY"));
                EndLeg(leg, true);
            }
            else
            {
                var peer = NewLeg("", target, "RINGING", "N", myTel, call, callId, legId, false);
                Update(CONN, leg, ("State", "RINGBACK"), ("PeerId", X.Str(peer, "Id")));
            }
            return legId;
        }

        object[] Ring(string shortName, string from, string name)
        {
            var dev = DeviceFor(shortName) ?? throw Fail("NOENTITY", "No device " + shortName);
            var target = Forwarded(dev, null, out string outside);
            if (target == null) return new object[] { new XElement("Forwarded", outside) };
            if (X.IsTrue(X.Str(target, "DndState"))) throw Fail("WRONGSTATE", "Device " + X.Str(target, "ShortName") + " is on do-not-disturb");
            var call = CallInfo(Party(from, name), Party(X.Str(dev, "ShortName"), X.Str(target, "Name")));
            var leg = NewLeg("", target, "RINGING", "I", from, call, X.NewId(), "", false);
            return new object[] { new XElement("Id", X.Str(leg, "Id")) };
        }

        object[] Feature(XElement dev, string feature, string state, string destination)
        {
            if (state == "") throw Fail("MISSINGPARAMETER", "State is missing");
            bool off = X.Eq(state, "OFF") || !X.IsTrue(state);
            if (X.Eq(feature, "DND")) Update("DEVICE", dev, ("DndState", off ? "" : "1"));
            else if (X.Eq(feature, "FORWARD"))
            {
                string to = off ? "" : X.Eq(state, "ON") ? destination : state;
                if (!off && to == "") throw Fail("MISSINGPARAMETER", "FORWARD ON needs a Destination");
                Update("DEVICE", dev, ("ForwardState", to));
            }
            else throw Fail("COMMANDNOTSUPPORTED", "Unknown feature " + feature);
            return null;
        }

        object[] Answer(XElement leg)
        {
            Require(leg, "RINGING");
            SetState(leg, "CONNECTED");
            var peer = Peer(leg);
            if (peer != null) SetState(peer, "CONNECTED");
            return null;
        }

        /// <summary>Ends the leg and everyone on its call (its peer, or the whole conference).</summary>
        void Hangup(XElement leg)
        {
            string conf = X.Str(leg, "ConferenceId");
            var party = new[] { leg, Peer(leg) }
                .Concat(conf == "" ? Enumerable.Empty<XElement>() : Table(CONN).Where(r => X.Eq(X.Str(r, "ConferenceId"), conf)))
                .Where(r => r != null).Distinct().ToList();
            foreach (var r in party) EndLeg(r, true);
        }

        /// <summary>A ringing call moves to another device; to an outside number it leaves the system.</summary>
        object[] Deflect(XElement leg, string destination)
        {
            Require(leg, "RINGING");
            var target = DeviceFor(destination);
            if (target != null)
            {
                if (target != DeviceOf(leg)) Update(CONN, leg, ("DeviceId", X.Str(target, "Id")), ("Call\\CalledContact\\Name", X.Str(target, "Name")));
                return null;
            }
            var peer = Peer(leg);
            if (peer != null) Update(CONN, peer, ("State", "CONNECTED"), ("PeerId", ""), ("Answered", 1));
            EndLeg(leg, false);
            return null;
        }

        /// <summary>The far end of this leg is put through to the destination and this leg ends;
        /// to voicemail the new leg is marked Voicemail=1 and connected at once.</summary>
        object[] Transfer(XElement leg, string destination, bool voicemail)
        {
            var target = DeviceFor(destination);
            if (voicemail && target == null) throw Fail("NOENTITY", "No device " + destination + " for voicemail");
            if (target != null && target == DeviceOf(leg)) throw Fail("WRONGSTATE", "Cannot transfer a call to its own device");
            if (!voicemail && target != null && X.IsTrue(X.Str(target, "DndState"))) throw Fail("WRONGSTATE", destination + " is on do-not-disturb");
            var far = Peer(leg);
            string farTel = X.Str(leg, "Number"), farName = far != null ? X.Str(DeviceOf(far), "Name")
                : X.Str(leg, X.IsTrue(X.Str(leg, "Initiator")) ? "Call\\CalledContact\\Name" : "Call\\CallerContact\\Name");
            if (target != null)
            {
                var call = CallInfo(Party(farTel, farName), Party(destination, X.Str(target, "Name")));
                var now = NewLeg("", target, voicemail ? "CONNECTED" : "RINGING", far != null ? "N" : "I", farTel, call,
                                 X.Str(leg, "CallId"), X.Str(far, "Id"), false);
                if (voicemail) Update(CONN, now, ("Voicemail", 1));
                if (far != null)
                    Update(CONN, far, ("State", voicemail ? "CONNECTED" : "RINGBACK"), ("PeerId", X.Str(now, "Id")), ("Number", destination),
                           ("Contact\\Tel", destination), ("Contact\\Name", X.Str(target, "Name")));
            }
            else if (far != null) Update(CONN, far, ("State", "CONNECTED"), ("PeerId", ""), ("Number", destination), ("Answered", 1),
                                         ("Contact\\Tel", destination), ("Contact\\Name", ""));
            EndLeg(leg, true);
            return null;
        }

        object[] Pickup(XElement dev, string destination)
        {
            XElement from = null;
            if (destination != "") from = DeviceFor(destination) ?? throw Fail("NOENTITY", "No device " + destination);
            var leg = Table(CONN).FirstOrDefault(r => State(r) == "RINGING" &&
                (from != null ? X.Eq(X.Str(r, "DeviceId"), X.Str(from, "Id")) : !X.Eq(X.Str(r, "DeviceId"), X.Str(dev, "Id"))))
                ?? throw Fail("WRONGSTATE", "No ringing call" + (destination == "" ? "" : " on " + destination));
            Update(CONN, leg, ("DeviceId", X.Str(dev, "Id")), ("Call\\CalledContact\\Name", X.Str(dev, "Name")));
            Answer(leg);
            return new object[] { new XElement("Id", X.Str(leg, "Id")) };
        }

        /// <summary>Holds the call and dials a consult call from the same device.</summary>
        object[] SetupConsult(Connection c, XElement leg, string destination, string newId)
        {
            Require(leg, "CONNECTED", "HELD");
            if (State(leg) == "CONNECTED") SetState(leg, "HELD");
            var consult = MakeCall(DeviceOf(leg) ?? throw Fail("NOENTITY", "The call has no device"), destination, newId);
            return new object[] { new XElement("ConsultId", consult), new XElement("Id", X.Str(leg, "Id")) };
        }

        void CheckPair(XElement held, XElement consult)
        {
            if (held == consult || !X.Eq(X.Str(held, "DeviceId"), X.Str(consult, "DeviceId")))
                throw Fail("WRONGSTATE", "The two calls are not on one device");
        }

        object[] TransferCancel(XElement held, XElement consult)
        {
            CheckPair(held, consult);
            Hangup(consult);
            if (State(held) == "HELD") SetState(held, "CONNECTED");
            return null;
        }

        /// <summary>The far ends of the held and the consult call are joined; this device drops out.</summary>
        object[] TransferComplete(XElement held, XElement consult)
        {
            CheckPair(held, consult);
            XElement farH = Peer(held), farC = Peer(consult);
            string telH = X.Str(held, "Number"), telC = X.Str(consult, "Number");
            bool ringing = State(consult) != "CONNECTED";
            if (farH != null)
                Update(CONN, farH, ("PeerId", X.Str(farC, "Id")), ("Number", telC), ("Contact\\Tel", telC),
                       ("Contact\\Name", X.Str(consult, "Contact\\Name")), ("State", ringing && farC != null ? "RINGBACK" : "CONNECTED"));
            if (farC != null) Update(CONN, farC, ("PeerId", X.Str(farH, "Id")), ("Number", telH), ("Contact\\Tel", telH),
                                     ("Contact\\Name", X.Str(held, "Contact\\Name")));
            EndLeg(held, true);
            EndLeg(consult, true);
            return null;
        }

        /// <summary>The held call joins the consult call: the consult leg and both far ends become
        /// CONFERENCED with one ConferenceId; the held leg goes away.</summary>
        object[] ConferenceComplete(XElement held, XElement consult)
        {
            CheckPair(held, consult);
            Require(consult, "CONNECTED", "CONFERENCED");
            string conf = X.Str(consult, "ConferenceId") != "" ? X.Str(consult, "ConferenceId") : X.Str(consult, "CallId");
            var farH = Peer(held);
            foreach (var r in new[] { consult, Peer(consult), farH }.Where(r => r != null))
                Update(CONN, r, ("State", "CONFERENCED"), ("ConferenceId", conf));
            if (farH != null) Update(CONN, farH, ("PeerId", X.Str(consult, "Id")));
            EndLeg(held, false);
            return null;
        }

        /// <summary>A MESSAGE row for the destination (a DEVICE or USER ShortName).</summary>
        object[] SendMessage(Connection c, XElement v)
        {
            string dest = Need(v, "Destination");
            var to = FindBy("DEVICE", "ShortName", dest) ?? FindBy("USER", "ShortName", dest) ?? throw Fail("NOENTITY", "No device or user " + dest);
            string sender = c.UserId != "" ? c.UserId : c.DeviceId;
            var from = Find("USER", sender) ?? Find("DEVICE", sender);
            string id = X.NewId(), thread = X.Str(v, "ThreadMessageId");
            var row = new XElement("Row", new XElement("Id", id), new XElement("UserId", X.Str(to, "Id")),
                new XElement("CreateUserId", sender), new XElement("Destination", dest), new XElement("Body", X.Str(v, "Body")),
                X.Str(v, "ClassType") == "" ? null : new XElement("ClassType", X.Str(v, "ClassType")),
                new XElement("ThreadMessageId", thread == "" ? id : thread), new XElement("Unread", 1),
                new XElement("Sent", X.Now()), new XElement("Folder", "Inbox"),
                new XElement("ReplyAddress", X.Str(from, "ShortName")), new XElement("ReplyName", X.Str(from, "Name")));
            Insert("MESSAGE", row);
            // An accept or a reject settles the peer requests that its destination sent here.
            if (X.Eq(X.Str(v, "ClassType"), "MA") || X.Eq(X.Str(v, "ClassType"), "MJ"))
                foreach (var r in Table("MESSAGE").Where(r => X.Eq(X.Str(r, "ClassType"), "MR") && X.Eq(X.Str(r, "CreateUserId"), X.Str(to, "Id"))
                             && (X.Eq(X.Str(r, "UserId"), c.UserId) || X.Eq(X.Str(r, "UserId"), c.DeviceId))).ToList())
                    Update("MESSAGE", r, ("Unread", 0));
            return new object[] { new XElement("Id", id) };
        }
    }
}
