// Stand-in for the remote XNet command server: Building_Requirements (company-wide requirements and
// their state per building).
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

public static class Requirements
{
    public static Data_Out Handle(RootContext ctx, Building_Requirement_Data_In data)
    {
        if (data == null) throw new CommandFailure("Недостига Building_Requirement_Data.");
        using var db = ctx.OpenCompany(data.Database);
        switch ((data.Action ?? "").Trim())
        {
            case "read":
                return Read(db);
            case "add":
                if (string.IsNullOrWhiteSpace(data.Title)) throw new CommandFailure("Внесете наслов.");
                var id = Db.Insert(db, "INSERT INTO building_requirements (title, description, due_date, active, created_by_user_id, created_by_name, created_at) VALUES (@title, @description, @due, 1, @user, @name, NOW())",
                    new { title = data.Title.Trim(), description = data.Description, due = data.Due_Date?.Date, user = data.User_ID, name = data.User_Name });
                var added = RootData.Ok();
                added.Last_Insert_ID = (int)id;
                return added;
            case "read_assignments":
                return ReadAssignments(db, data.Requirement_ID ?? 0);
            case "advance":
                return Change(db, data, current => current switch
                {
                    "pending" => "started",
                    "started" => "completed",
                    _ => throw new CommandFailure(current == "completed" ? "Обврската е веќе завршена." : "Изземена зграда не може да се придвижи.")
                });
            case "exempt":
                return Change(db, data, current => current == "completed" ? throw new CommandFailure("Завршена обврска не може да се изземе.") : "exempted");
            default:
                throw new CommandFailure($"Непозната постапка '{data.Action}'.");
        }
    }

    /// <summary>Counts over the buildings that are not archived; a building with no row is pending.</summary>
    static Data_Out Read(MySqlConnection db)
    {
        var rows = Db.Query(db, @"SELECT r.*,
                (SELECT COUNT(*) FROM managed_objects o WHERE o.status IS NULL OR o.status <> 'archived') AS building_count,
                (SELECT COUNT(*) FROM managed_objects o LEFT JOIN building_requirement_assignments a ON a.object_id = o.id AND a.requirement_id = r.id
                    WHERE (o.status IS NULL OR o.status <> 'archived') AND COALESCE(a.status,'pending') = 'pending') AS unassigned_count,
                (SELECT COUNT(*) FROM building_requirement_assignments a JOIN managed_objects o ON o.id = a.object_id WHERE a.requirement_id = r.id AND a.status = 'exempted' AND (o.status IS NULL OR o.status <> 'archived')) AS exempted_count,
                (SELECT COUNT(*) FROM building_requirement_assignments a JOIN managed_objects o ON o.id = a.object_id WHERE a.requirement_id = r.id AND a.status = 'started' AND (o.status IS NULL OR o.status <> 'archived')) AS started_count,
                (SELECT COUNT(*) FROM building_requirement_assignments a JOIN managed_objects o ON o.id = a.object_id WHERE a.requirement_id = r.id AND a.status = 'completed' AND (o.status IS NULL OR o.status <> 'archived')) AS completed_count
            FROM building_requirements r ORDER BY r.active DESC, r.due_date IS NULL, r.due_date, r.id");
        var result = RootData.Ok();
        result.Building_Requirements = rows.Select(row => new Building_Requirement_Out
        {
            ID = row.Value<int>("id"), Title = row.Value<string>("title"), Description = row.Value<string>("description"),
            Due_Date = row.Value<DateTime?>("due_date"), Active = row.Value<int>("active") != 0,
            Building_Count = row.Value<int>("building_count"), Unassigned_Count = row.Value<int>("unassigned_count"),
            Exempted_Count = row.Value<int>("exempted_count"), Started_Count = row.Value<int>("started_count"),
            Completed_Count = row.Value<int>("completed_count"), Created_By_User_ID = row.Value<int?>("created_by_user_id"),
            Created_By_Name = row.Value<string>("created_by_name"), Created_At = row.Value<DateTime?>("created_at")
        }).ToList();
        return result;
    }

    static Data_Out ReadAssignments(MySqlConnection db, int requirementId)
    {
        if (Db.One(db, "SELECT id FROM building_requirements WHERE id = @id", new { id = requirementId }) == null)
            throw new CommandFailure("Обврската не постои.");
        var rows = Db.Query(db, @"SELECT COALESCE(a.id, 0) AS id, o.id AS object_id, o.name, o.address, o.number, COALESCE(a.status, 'pending') AS status
            FROM managed_objects o LEFT JOIN building_requirement_assignments a ON a.object_id = o.id AND a.requirement_id = @id
            WHERE o.status IS NULL OR o.status <> 'archived' ORDER BY o.name, o.id", new { id = requirementId });
        var result = RootData.Ok();
        result.Building_Requirement_Assignments = rows.Select(row => new Building_Requirement_Assignment_Out
        {
            ID = row.Value<long>("id"), Requirement_ID = requirementId, Object_ID = row.Value<int>("object_id"),
            Building_Name = row.Value<string>("name"), Address = row.Value<string>("address"), Number = row.Value<string>("number"),
            Status = row.Value<string>("status")
        }).ToList();
        return result;
    }

    static Data_Out Change(MySqlConnection db, Building_Requirement_Data_In data, Func<string, string> next)
    {
        var requirementId = data.Requirement_ID ?? 0;
        var objectId = data.Object_ID ?? 0;
        if (Db.One(db, "SELECT id FROM building_requirements WHERE id = @id", new { id = requirementId }) == null) throw new CommandFailure("Обврската не постои.");
        if (Db.One(db, "SELECT id FROM managed_objects WHERE id = @id", new { id = objectId }) == null) throw new CommandFailure("Зградата не постои.");
        var current = Db.Scalar<string>(db, "SELECT status FROM building_requirement_assignments WHERE requirement_id = @requirementId AND object_id = @objectId", new { requirementId, objectId });
        var status = next(string.IsNullOrWhiteSpace(current) ? "pending" : current);
        Db.Exec(db, @"INSERT INTO building_requirement_assignments (requirement_id, object_id, status, updated_user_id, updated_user_name, updated_time)
            VALUES (@requirementId, @objectId, @status, @user, @name, NOW())
            ON DUPLICATE KEY UPDATE status = VALUES(status), updated_user_id = VALUES(updated_user_id), updated_user_name = VALUES(updated_user_name), updated_time = VALUES(updated_time)",
            new { requirementId, objectId, status, user = data.User_ID, name = data.User_Name });
        return RootData.Ok();
    }
}
